<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HFChannels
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HFChannels))
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnDelete = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbChannelName = New System.Windows.Forms.ComboBox
        Me.cmbCallsigns = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmbCenterFrequencies = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnUpdateChannelList = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Enabled = False
        Me.btnUpdate.Location = New System.Drawing.Point(312, 69)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(135, 29)
        Me.btnUpdate.TabIndex = 5
        Me.btnUpdate.Text = "Update This Channel"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Enabled = False
        Me.btnDelete.Location = New System.Drawing.Point(163, 69)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(135, 29)
        Me.btnDelete.TabIndex = 4
        Me.btnDelete.Text = "Delete This Channel"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Enabled = False
        Me.btnAdd.Location = New System.Drawing.Point(14, 69)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(135, 29)
        Me.btnAdd.TabIndex = 3
        Me.btnAdd.Text = "Add New Channel"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(461, 69)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(135, 29)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(50, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Channel Name:"
        '
        'cmbChannelName
        '
        Me.cmbChannelName.FormattingEnabled = True
        Me.cmbChannelName.Location = New System.Drawing.Point(53, 32)
        Me.cmbChannelName.Name = "cmbChannelName"
        Me.cmbChannelName.Size = New System.Drawing.Size(212, 21)
        Me.cmbChannelName.TabIndex = 0
        '
        'cmbCallsigns
        '
        Me.cmbCallsigns.FormattingEnabled = True
        Me.cmbCallsigns.Location = New System.Drawing.Point(281, 32)
        Me.cmbCallsigns.Name = "cmbCallsigns"
        Me.cmbCallsigns.Size = New System.Drawing.Size(122, 21)
        Me.cmbCallsigns.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(278, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Remote Callsign:"
        '
        'cmbCenterFrequencies
        '
        Me.cmbCenterFrequencies.FormattingEnabled = True
        Me.cmbCenterFrequencies.Location = New System.Drawing.Point(419, 32)
        Me.cmbCenterFrequencies.Name = "cmbCenterFrequencies"
        Me.cmbCenterFrequencies.Size = New System.Drawing.Size(179, 21)
        Me.cmbCenterFrequencies.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(416, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(94, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Center Frequency:"
        '
        'btnUpdateChannelList
        '
        Me.btnUpdateChannelList.Location = New System.Drawing.Point(14, 117)
        Me.btnUpdateChannelList.Name = "btnUpdateChannelList"
        Me.btnUpdateChannelList.Size = New System.Drawing.Size(203, 27)
        Me.btnUpdateChannelList.TabIndex = 9
        Me.btnUpdateChannelList.Text = "Update Channel List via Internet"
        Me.btnUpdateChannelList.UseVisualStyleBackColor = True
        '
        'HFChannels
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(637, 160)
        Me.Controls.Add(Me.btnUpdateChannelList)
        Me.Controls.Add(Me.cmbCenterFrequencies)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmbCallsigns)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbChannelName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnUpdate)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "HFChannels"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HF Forwarding Channels"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbChannelName As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCallsigns As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbCenterFrequencies As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnUpdateChannelList As System.Windows.Forms.Button
End Class
