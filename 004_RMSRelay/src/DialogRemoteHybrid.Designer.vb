<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogRemoteHybrid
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogRemoteHybrid))
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.grpDescription = New System.Windows.Forms.GroupBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkEnableRadioReports = New System.Windows.Forms.CheckBox()
        Me.lblRadioUpdateTime = New System.Windows.Forms.Label()
        Me.txtRadioReportTime = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnSendRadioUpdateRequest = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.grpDescription.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Control
        Me.txtDescription.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDescription.Location = New System.Drawing.Point(16, 18)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.Size = New System.Drawing.Size(351, 88)
        Me.txtDescription.TabIndex = 0
        Me.txtDescription.TabStop = False
        Me.txtDescription.Text = "Options on this screen control station reports and updates sent to another hybrid" &
    " station via radio." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Radio updates are used for hybrid RMS that ar" &
    "e not connected to the Internet."
        '
        'grpDescription
        '
        Me.grpDescription.BackColor = System.Drawing.SystemColors.Control
        Me.grpDescription.Controls.Add(Me.txtDescription)
        Me.grpDescription.Location = New System.Drawing.Point(21, 15)
        Me.grpDescription.Name = "grpDescription"
        Me.grpDescription.Size = New System.Drawing.Size(381, 117)
        Me.grpDescription.TabIndex = 1
        Me.grpDescription.TabStop = False
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(76, 392)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(109, 33)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(236, 392)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(109, 33)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkEnableRadioReports
        '
        Me.chkEnableRadioReports.AutoSize = True
        Me.chkEnableRadioReports.Location = New System.Drawing.Point(20, 25)
        Me.chkEnableRadioReports.Name = "chkEnableRadioReports"
        Me.chkEnableRadioReports.Size = New System.Drawing.Size(334, 17)
        Me.chkEnableRadioReports.TabIndex = 4
        Me.chkEnableRadioReports.Text = "Enable automatic radio updates when the Internet is not available"
        Me.chkEnableRadioReports.UseVisualStyleBackColor = True
        '
        'lblRadioUpdateTime
        '
        Me.lblRadioUpdateTime.AutoSize = True
        Me.lblRadioUpdateTime.Location = New System.Drawing.Point(20, 58)
        Me.lblRadioUpdateTime.Name = "lblRadioUpdateTime"
        Me.lblRadioUpdateTime.Size = New System.Drawing.Size(197, 13)
        Me.lblRadioUpdateTime.TabIndex = 6
        Me.lblRadioUpdateTime.Text = "Time of day (hh:mm, 24 hour, local time):"
        '
        'txtRadioReportTime
        '
        Me.txtRadioReportTime.Location = New System.Drawing.Point(218, 56)
        Me.txtRadioReportTime.Name = "txtRadioReportTime"
        Me.txtRadioReportTime.Size = New System.Drawing.Size(61, 20)
        Me.txtRadioReportTime.TabIndex = 7
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtRadioReportTime)
        Me.GroupBox1.Controls.Add(Me.lblRadioUpdateTime)
        Me.GroupBox1.Controls.Add(Me.chkEnableRadioReports)
        Me.GroupBox1.Location = New System.Drawing.Point(21, 156)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(381, 95)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatic reports and updates when the Internet is not available"
        '
        'btnSendRadioUpdateRequest
        '
        Me.btnSendRadioUpdateRequest.Location = New System.Drawing.Point(98, 37)
        Me.btnSendRadioUpdateRequest.Name = "btnSendRadioUpdateRequest"
        Me.btnSendRadioUpdateRequest.Size = New System.Drawing.Size(185, 28)
        Me.btnSendRadioUpdateRequest.TabIndex = 10
        Me.btnSendRadioUpdateRequest.Text = "Send request for network update"
        Me.btnSendRadioUpdateRequest.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnSendRadioUpdateRequest)
        Me.GroupBox2.Location = New System.Drawing.Point(21, 280)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(381, 91)
        Me.GroupBox2.TabIndex = 11
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Manual network updates"
        '
        'DialogRemoteHybrid
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(420, 455)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.grpDescription)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogRemoteHybrid"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Hybrid Station Reports and Updates via Radio"
        Me.grpDescription.ResumeLayout(False)
        Me.grpDescription.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents grpDescription As GroupBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents chkEnableRadioReports As CheckBox
    Friend WithEvents lblRadioUpdateTime As Label
    Friend WithEvents txtRadioReportTime As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnSendRadioUpdateRequest As Button
    Friend WithEvents GroupBox2 As GroupBox
End Class
