<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogCoLocatedRMS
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogCoLocatedRMS))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.grdRMS = New System.Windows.Forms.DataGridView()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIPaddress = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPort = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkEnableCoLocatedRMS = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnTestConnections = New System.Windows.Forms.Button()
        Me.txtTestConnection = New System.Windows.Forms.TextBox()
        CType(Me.grdRMS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.AcceptsReturn = True
        Me.TextBox1.BackColor = System.Drawing.SystemColors.Control
        Me.TextBox1.Location = New System.Drawing.Point(19, 28)
        Me.TextBox1.Margin = New System.Windows.Forms.Padding(8)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(560, 163)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.TabStop = False
        Me.TextBox1.Text = resources.GetString("TextBox1.Text")
        '
        'grdRMS
        '
        Me.grdRMS.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdRMS.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCallsign, Me.colIPaddress, Me.colPort})
        Me.grdRMS.Location = New System.Drawing.Point(91, 58)
        Me.grdRMS.Name = "grdRMS"
        Me.grdRMS.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdRMS.RowHeadersVisible = False
        Me.grdRMS.Size = New System.Drawing.Size(373, 129)
        Me.grdRMS.TabIndex = 1
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "Callsign"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ToolTipText = "Callsign of co-located RMS"
        '
        'colIPaddress
        '
        Me.colIPaddress.HeaderText = "IP Address"
        Me.colIPaddress.Name = "colIPaddress"
        Me.colIPaddress.ToolTipText = "IP address of RMS where RMS Relay is running"
        Me.colIPaddress.Width = 150
        '
        'colPort
        '
        Me.colPort.HeaderText = "Port Number"
        Me.colPort.Name = "colPort"
        Me.colPort.ToolTipText = "Network port RMS is listening on"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkEnableCoLocatedRMS)
        Me.GroupBox1.Controls.Add(Me.grdRMS)
        Me.GroupBox1.Location = New System.Drawing.Point(29, 221)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(537, 202)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "List of  Callsigns, IP addresses and ports for RMS Relay on co-located RMS   (do n" & _
    "ot include this one)"
        '
        'chkEnableCoLocatedRMS
        '
        Me.chkEnableCoLocatedRMS.AutoSize = True
        Me.chkEnableCoLocatedRMS.Location = New System.Drawing.Point(91, 28)
        Me.chkEnableCoLocatedRMS.Name = "chkEnableCoLocatedRMS"
        Me.chkEnableCoLocatedRMS.Size = New System.Drawing.Size(139, 17)
        Me.chkEnableCoLocatedRMS.TabIndex = 2
        Me.chkEnableCoLocatedRMS.Text = "Enable co-located RMS"
        Me.chkEnableCoLocatedRMS.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(62, 479)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(107, 28)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(247, 479)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(107, 28)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnTestConnections
        '
        Me.btnTestConnections.Location = New System.Drawing.Point(432, 479)
        Me.btnTestConnections.Name = "btnTestConnections"
        Me.btnTestConnections.Size = New System.Drawing.Size(107, 28)
        Me.btnTestConnections.TabIndex = 5
        Me.btnTestConnections.Text = "Test Connections"
        Me.btnTestConnections.UseVisualStyleBackColor = True
        '
        'txtTestConnection
        '
        Me.txtTestConnection.Location = New System.Drawing.Point(35, 437)
        Me.txtTestConnection.Name = "txtTestConnection"
        Me.txtTestConnection.ReadOnly = True
        Me.txtTestConnection.Size = New System.Drawing.Size(531, 20)
        Me.txtTestConnection.TabIndex = 6
        Me.txtTestConnection.TabStop = False
        Me.txtTestConnection.Visible = False
        '
        'DialogCoLocatedRMS
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(600, 536)
        Me.Controls.Add(Me.txtTestConnection)
        Me.Controls.Add(Me.btnTestConnections)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TextBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogCoLocatedRMS"
        Me.Text = "Co-located hybrid RMS"
        CType(Me.grdRMS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents grdRMS As System.Windows.Forms.DataGridView
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents colCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIPaddress As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPort As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnTestConnections As System.Windows.Forms.Button
    Friend WithEvents txtTestConnection As System.Windows.Forms.TextBox
    Friend WithEvents chkEnableCoLocatedRMS As System.Windows.Forms.CheckBox

End Class
