<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogRadioForwardingControl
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogRadioForwardingControl))
        Me.btnRoSelNoRMS = New System.Windows.Forms.Button()
        Me.btnRoSelectAllRMS = New System.Windows.Forms.Button()
        Me.chkRoRMSforwardList = New System.Windows.Forms.CheckedListBox()
        Me.btnRoForwardToSelectedRMS = New System.Windows.Forms.RadioButton()
        Me.btnRoForwardToAnyRMS = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkNoCMSForwarding = New System.Windows.Forms.CheckBox()
        Me.chkRadioOnlyEndpoint = New System.Windows.Forms.CheckBox()
        Me.txtHopDelayExtra = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnRoSelNoRMS
        '
        Me.btnRoSelNoRMS.Location = New System.Drawing.Point(102, 381)
        Me.btnRoSelNoRMS.Name = "btnRoSelNoRMS"
        Me.btnRoSelNoRMS.Size = New System.Drawing.Size(63, 23)
        Me.btnRoSelNoRMS.TabIndex = 10
        Me.btnRoSelNoRMS.Text = "None"
        Me.btnRoSelNoRMS.UseVisualStyleBackColor = True
        '
        'btnRoSelectAllRMS
        '
        Me.btnRoSelectAllRMS.Location = New System.Drawing.Point(30, 381)
        Me.btnRoSelectAllRMS.Name = "btnRoSelectAllRMS"
        Me.btnRoSelectAllRMS.Size = New System.Drawing.Size(63, 23)
        Me.btnRoSelectAllRMS.TabIndex = 9
        Me.btnRoSelectAllRMS.Text = "All"
        Me.btnRoSelectAllRMS.UseVisualStyleBackColor = True
        '
        'chkRoRMSforwardList
        '
        Me.chkRoRMSforwardList.CheckOnClick = True
        Me.chkRoRMSforwardList.FormattingEnabled = True
        Me.chkRoRMSforwardList.Location = New System.Drawing.Point(25, 62)
        Me.chkRoRMSforwardList.Name = "chkRoRMSforwardList"
        Me.chkRoRMSforwardList.Size = New System.Drawing.Size(147, 304)
        Me.chkRoRMSforwardList.TabIndex = 8
        '
        'btnRoForwardToSelectedRMS
        '
        Me.btnRoForwardToSelectedRMS.AutoSize = True
        Me.btnRoForwardToSelectedRMS.Location = New System.Drawing.Point(25, 38)
        Me.btnRoForwardToSelectedRMS.Name = "btnRoForwardToSelectedRMS"
        Me.btnRoForwardToSelectedRMS.Size = New System.Drawing.Size(174, 17)
        Me.btnRoForwardToSelectedRMS.TabIndex = 7
        Me.btnRoForwardToSelectedRMS.TabStop = True
        Me.btnRoForwardToSelectedRMS.Text = "Allow use of only selected RMS"
        Me.btnRoForwardToSelectedRMS.UseVisualStyleBackColor = True
        '
        'btnRoForwardToAnyRMS
        '
        Me.btnRoForwardToAnyRMS.AutoSize = True
        Me.btnRoForwardToAnyRMS.Location = New System.Drawing.Point(25, 19)
        Me.btnRoForwardToAnyRMS.Name = "btnRoForwardToAnyRMS"
        Me.btnRoForwardToAnyRMS.Size = New System.Drawing.Size(122, 17)
        Me.btnRoForwardToAnyRMS.TabIndex = 6
        Me.btnRoForwardToAnyRMS.TabStop = True
        Me.btnRoForwardToAnyRMS.Text = "Allow use of all RMS"
        Me.btnRoForwardToAnyRMS.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnRoSelNoRMS)
        Me.GroupBox2.Controls.Add(Me.btnRoSelectAllRMS)
        Me.GroupBox2.Controls.Add(Me.chkRoRMSforwardList)
        Me.GroupBox2.Controls.Add(Me.btnRoForwardToSelectedRMS)
        Me.GroupBox2.Controls.Add(Me.btnRoForwardToAnyRMS)
        Me.GroupBox2.Location = New System.Drawing.Point(41, 35)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(207, 424)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "RMS to forward through"
        '
        'chkNoCMSForwarding
        '
        Me.chkNoCMSForwarding.AutoSize = True
        Me.chkNoCMSForwarding.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkNoCMSForwarding.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkNoCMSForwarding.Location = New System.Drawing.Point(119, 67)
        Me.chkNoCMSForwarding.Name = "chkNoCMSForwarding"
        Me.chkNoCMSForwarding.Size = New System.Drawing.Size(164, 17)
        Me.chkNoCMSForwarding.TabIndex = 38
        Me.chkNoCMSForwarding.Text = "Disallow forwarding to a CMS"
        Me.chkNoCMSForwarding.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkNoCMSForwarding.UseVisualStyleBackColor = True
        '
        'chkRadioOnlyEndpoint
        '
        Me.chkRadioOnlyEndpoint.AutoSize = True
        Me.chkRadioOnlyEndpoint.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkRadioOnlyEndpoint.Location = New System.Drawing.Point(22, 45)
        Me.chkRadioOnlyEndpoint.Name = "chkRadioOnlyEndpoint"
        Me.chkRadioOnlyEndpoint.Size = New System.Drawing.Size(261, 17)
        Me.chkRadioOnlyEndpoint.TabIndex = 37
        Me.chkRadioOnlyEndpoint.Text = "Radio-only end point. No forwarding to other RMS"
        Me.chkRadioOnlyEndpoint.UseVisualStyleBackColor = True
        '
        'txtHopDelayExtra
        '
        Me.txtHopDelayExtra.Location = New System.Drawing.Point(227, 19)
        Me.txtHopDelayExtra.Name = "txtHopDelayExtra"
        Me.txtHopDelayExtra.Size = New System.Drawing.Size(56, 20)
        Me.txtHopDelayExtra.TabIndex = 36
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(214, 13)
        Me.Label1.TabIndex = 35
        Me.Label1.Text = "Extra time to foward through RMS (minutes):"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkNoCMSForwarding)
        Me.GroupBox1.Controls.Add(Me.chkRadioOnlyEndpoint)
        Me.GroupBox1.Controls.Add(Me.txtHopDelayExtra)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(270, 35)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(299, 98)
        Me.GroupBox1.TabIndex = 40
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Station Forwarding Options"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(315, 479)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 26)
        Me.btnCancel.TabIndex = 42
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(213, 479)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 26)
        Me.btnSave.TabIndex = 41
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'DialogRadioForwardingControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(599, 519)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogRadioForwardingControl"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Radio-Only Message Forwarding Control"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnRoSelNoRMS As System.Windows.Forms.Button
    Friend WithEvents btnRoSelectAllRMS As System.Windows.Forms.Button
    Friend WithEvents chkRoRMSforwardList As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnRoForwardToSelectedRMS As System.Windows.Forms.RadioButton
    Friend WithEvents btnRoForwardToAnyRMS As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkNoCMSForwarding As System.Windows.Forms.CheckBox
    Friend WithEvents chkRadioOnlyEndpoint As System.Windows.Forms.CheckBox
    Friend WithEvents txtHopDelayExtra As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
End Class
