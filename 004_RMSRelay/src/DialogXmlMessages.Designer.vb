<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogXmlMessages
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogXmlMessages))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkEnableXmlConnections = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnEditCallsign = New System.Windows.Forms.Button()
        Me.btnRemoveCallsign = New System.Windows.Forms.Button()
        Me.btnAddCallsign = New System.Windows.Forms.Button()
        Me.grdAuthorizedCallsigns = New System.Windows.Forms.DataGridView()
        Me.ColCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkEmailRequirePassword = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnSmtpAllowAuthorized = New System.Windows.Forms.RadioButton()
        Me.btnSmtpAllowRegistered = New System.Windows.Forms.RadioButton()
        Me.btnSmtpAllowAll = New System.Windows.Forms.RadioButton()
        Me.txtXmlIPRestriction = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbXmlIPAddress = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtXmlPort = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.GroupBox3.SuspendLayout()
        CType(Me.grdAuthorizedCallsigns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(80, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(246, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Control Message Submission via XML Connections"
        '
        'chkEnableXmlConnections
        '
        Me.chkEnableXmlConnections.AutoSize = True
        Me.chkEnableXmlConnections.Location = New System.Drawing.Point(95, 38)
        Me.chkEnableXmlConnections.Name = "chkEnableXmlConnections"
        Me.chkEnableXmlConnections.Size = New System.Drawing.Size(183, 17)
        Me.chkEnableXmlConnections.TabIndex = 1
        Me.chkEnableXmlConnections.Text = "Enable XML message submission"
        Me.chkEnableXmlConnections.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnEditCallsign)
        Me.GroupBox3.Controls.Add(Me.btnRemoveCallsign)
        Me.GroupBox3.Controls.Add(Me.btnAddCallsign)
        Me.GroupBox3.Controls.Add(Me.grdAuthorizedCallsigns)
        Me.GroupBox3.Location = New System.Drawing.Point(74, 337)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(370, 128)
        Me.GroupBox3.TabIndex = 21
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Authorized Callsigns"
        '
        'btnEditCallsign
        '
        Me.btnEditCallsign.Location = New System.Drawing.Point(205, 88)
        Me.btnEditCallsign.Name = "btnEditCallsign"
        Me.btnEditCallsign.Size = New System.Drawing.Size(109, 23)
        Me.btnEditCallsign.TabIndex = 15
        Me.btnEditCallsign.Text = "Change Password"
        Me.btnEditCallsign.UseVisualStyleBackColor = True
        '
        'btnRemoveCallsign
        '
        Me.btnRemoveCallsign.Location = New System.Drawing.Point(205, 58)
        Me.btnRemoveCallsign.Name = "btnRemoveCallsign"
        Me.btnRemoveCallsign.Size = New System.Drawing.Size(109, 23)
        Me.btnRemoveCallsign.TabIndex = 14
        Me.btnRemoveCallsign.Text = "Remove Callsign"
        Me.btnRemoveCallsign.UseVisualStyleBackColor = True
        '
        'btnAddCallsign
        '
        Me.btnAddCallsign.Location = New System.Drawing.Point(205, 28)
        Me.btnAddCallsign.Name = "btnAddCallsign"
        Me.btnAddCallsign.Size = New System.Drawing.Size(109, 23)
        Me.btnAddCallsign.TabIndex = 13
        Me.btnAddCallsign.Text = "Add Callsign"
        Me.btnAddCallsign.UseVisualStyleBackColor = True
        '
        'grdAuthorizedCallsigns
        '
        Me.grdAuthorizedCallsigns.AllowUserToAddRows = False
        Me.grdAuthorizedCallsigns.AllowUserToDeleteRows = False
        Me.grdAuthorizedCallsigns.AllowUserToResizeColumns = False
        Me.grdAuthorizedCallsigns.AllowUserToResizeRows = False
        Me.grdAuthorizedCallsigns.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdAuthorizedCallsigns.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdAuthorizedCallsigns.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdAuthorizedCallsigns.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColCallsign})
        Me.grdAuthorizedCallsigns.Location = New System.Drawing.Point(21, 28)
        Me.grdAuthorizedCallsigns.MultiSelect = False
        Me.grdAuthorizedCallsigns.Name = "grdAuthorizedCallsigns"
        Me.grdAuthorizedCallsigns.ReadOnly = True
        Me.grdAuthorizedCallsigns.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdAuthorizedCallsigns.RowHeadersVisible = False
        Me.grdAuthorizedCallsigns.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.grdAuthorizedCallsigns.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdAuthorizedCallsigns.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdAuthorizedCallsigns.Size = New System.Drawing.Size(166, 83)
        Me.grdAuthorizedCallsigns.TabIndex = 12
        Me.grdAuthorizedCallsigns.TabStop = False
        '
        'ColCallsign
        '
        Me.ColCallsign.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ColCallsign.HeaderText = "Callsign"
        Me.ColCallsign.Name = "ColCallsign"
        Me.ColCallsign.ReadOnly = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkEmailRequirePassword)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.btnSmtpAllowAuthorized)
        Me.GroupBox2.Controls.Add(Me.btnSmtpAllowRegistered)
        Me.GroupBox2.Controls.Add(Me.btnSmtpAllowAll)
        Me.GroupBox2.Controls.Add(Me.txtXmlIPRestriction)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(72, 168)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(373, 148)
        Me.GroupBox2.TabIndex = 20
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Access Controls"
        '
        'chkEmailRequirePassword
        '
        Me.chkEmailRequirePassword.AutoSize = True
        Me.chkEmailRequirePassword.Location = New System.Drawing.Point(21, 64)
        Me.chkEmailRequirePassword.Name = "chkEmailRequirePassword"
        Me.chkEmailRequirePassword.Size = New System.Drawing.Size(291, 17)
        Me.chkEmailRequirePassword.TabIndex = 12
        Me.chkEmailRequirePassword.Text = "Require clients to send passwords with their e-mail logon"
        Me.chkEmailRequirePassword.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(21, 43)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(270, 13)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "(Use '*' for wildcard.  For example 192.168.*.* or 10.*.*.*)"
        '
        'btnSmtpAllowAuthorized
        '
        Me.btnSmtpAllowAuthorized.AutoSize = True
        Me.btnSmtpAllowAuthorized.Location = New System.Drawing.Point(21, 120)
        Me.btnSmtpAllowAuthorized.Name = "btnSmtpAllowAuthorized"
        Me.btnSmtpAllowAuthorized.Size = New System.Drawing.Size(315, 17)
        Me.btnSmtpAllowAuthorized.TabIndex = 10
        Me.btnSmtpAllowAuthorized.TabStop = True
        Me.btnSmtpAllowAuthorized.Text = "Allow connections only by authorized callsigns (specify below)"
        Me.btnSmtpAllowAuthorized.UseVisualStyleBackColor = True
        '
        'btnSmtpAllowRegistered
        '
        Me.btnSmtpAllowRegistered.AutoSize = True
        Me.btnSmtpAllowRegistered.Location = New System.Drawing.Point(21, 102)
        Me.btnSmtpAllowRegistered.Name = "btnSmtpAllowRegistered"
        Me.btnSmtpAllowRegistered.Size = New System.Drawing.Size(264, 17)
        Me.btnSmtpAllowRegistered.TabIndex = 9
        Me.btnSmtpAllowRegistered.TabStop = True
        Me.btnSmtpAllowRegistered.Text = "Allow connections from registered Winlink callsigns"
        Me.btnSmtpAllowRegistered.UseVisualStyleBackColor = True
        '
        'btnSmtpAllowAll
        '
        Me.btnSmtpAllowAll.AutoSize = True
        Me.btnSmtpAllowAll.Location = New System.Drawing.Point(21, 83)
        Me.btnSmtpAllowAll.Name = "btnSmtpAllowAll"
        Me.btnSmtpAllowAll.Size = New System.Drawing.Size(253, 17)
        Me.btnSmtpAllowAll.TabIndex = 8
        Me.btnSmtpAllowAll.TabStop = True
        Me.btnSmtpAllowAll.Text = "Allow connections from any callsign@winlink.org"
        Me.btnSmtpAllowAll.UseVisualStyleBackColor = True
        '
        'txtXmlIPRestriction
        '
        Me.txtXmlIPRestriction.Location = New System.Drawing.Point(120, 20)
        Me.txtXmlIPRestriction.Name = "txtXmlIPRestriction"
        Me.txtXmlIPRestriction.Size = New System.Drawing.Size(138, 20)
        Me.txtXmlIPRestriction.TabIndex = 7
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(21, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(97, 13)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Client IP restriction:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cmbXmlIPAddress)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtXmlPort)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Location = New System.Drawing.Point(72, 69)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(373, 86)
        Me.GroupBox1.TabIndex = 19
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "IP Address and Port for XML Connections"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(134, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "(default 25)"
        '
        'cmbXmlIPAddress
        '
        Me.cmbXmlIPAddress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbXmlIPAddress.FormattingEnabled = True
        Me.cmbXmlIPAddress.Location = New System.Drawing.Point(189, 22)
        Me.cmbXmlIPAddress.Name = "cmbXmlIPAddress"
        Me.cmbXmlIPAddress.Size = New System.Drawing.Size(158, 21)
        Me.cmbXmlIPAddress.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(171, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "IP address to receive connections:"
        '
        'txtXmlPort
        '
        Me.txtXmlPort.Location = New System.Drawing.Point(81, 47)
        Me.txtXmlPort.Name = "txtXmlPort"
        Me.txtXmlPort.Size = New System.Drawing.Size(48, 20)
        Me.txtXmlPort.TabIndex = 3
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(26, 49)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(54, 13)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "XML Port:"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(278, 495)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(93, 28)
        Me.btnCancel.TabIndex = 18
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(143, 495)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(93, 28)
        Me.btnSave.TabIndex = 17
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'DialogXmlMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(516, 548)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.chkEnableXmlConnections)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogXmlMessages"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "XML Message Control"
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.grdAuthorizedCallsigns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkEnableXmlConnections As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnEditCallsign As System.Windows.Forms.Button
    Friend WithEvents btnRemoveCallsign As System.Windows.Forms.Button
    Friend WithEvents btnAddCallsign As System.Windows.Forms.Button
    Friend WithEvents grdAuthorizedCallsigns As System.Windows.Forms.DataGridView
    Friend WithEvents ColCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEmailRequirePassword As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnSmtpAllowAuthorized As System.Windows.Forms.RadioButton
    Friend WithEvents btnSmtpAllowRegistered As System.Windows.Forms.RadioButton
    Friend WithEvents btnSmtpAllowAll As System.Windows.Forms.RadioButton
    Friend WithEvents txtXmlIPRestriction As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbXmlIPAddress As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtXmlPort As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
End Class
