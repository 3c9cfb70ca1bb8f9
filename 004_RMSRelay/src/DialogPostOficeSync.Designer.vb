<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogPostOficeSync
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogPostOficeSync))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkPoSyncEnable = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPoSyncPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPoSyncPort = New System.Windows.Forms.TextBox()
        Me.chkPoSyncDistributor = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkPoSyncOnlyKnown = New System.Windows.Forms.CheckBox()
        Me.rboSyncRequestDeny = New System.Windows.Forms.RadioButton()
        Me.rboSyncRequestAllow = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkPoSyncTrace = New System.Windows.Forms.CheckBox()
        Me.txtPoSyncIPAddress = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPoSyncRetryTime = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.grdSyncStationList = New System.Windows.Forms.DataGridView()
        Me.colEnable = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumPending = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumTries = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastTry = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastSuccess = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastIncoming = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAddress = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPort = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPassword = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLatitude = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLongitude = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNote = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnPoSyncAdd = New System.Windows.Forms.Button()
        Me.PoSyncRemoveStation = New System.Windows.Forms.Button()
        Me.PoSyncEditStation = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnTestConnection = New System.Windows.Forms.Button()
        Me.btnClearPendingMessages = New System.Windows.Forms.Button()
        Me.btnRequestSync = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.grdSyncStationList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(42, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(534, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Controls to synchronize messages between networked servers"
        '
        'chkPoSyncEnable
        '
        Me.chkPoSyncEnable.AutoSize = True
        Me.chkPoSyncEnable.Location = New System.Drawing.Point(19, 21)
        Me.chkPoSyncEnable.Name = "chkPoSyncEnable"
        Me.chkPoSyncEnable.Size = New System.Drawing.Size(176, 17)
        Me.chkPoSyncEnable.TabIndex = 1
        Me.chkPoSyncEnable.Text = "Enable network synchronization"
        Me.chkPoSyncEnable.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 96)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(317, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Optional password for incoming connections (leave blank if none):"
        '
        'txtPoSyncPassword
        '
        Me.txtPoSyncPassword.Location = New System.Drawing.Point(336, 94)
        Me.txtPoSyncPassword.Name = "txtPoSyncPassword"
        Me.txtPoSyncPassword.Size = New System.Drawing.Size(133, 20)
        Me.txtPoSyncPassword.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(375, 121)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Port:"
        '
        'txtPoSyncPort
        '
        Me.txtPoSyncPort.Location = New System.Drawing.Point(403, 119)
        Me.txtPoSyncPort.Name = "txtPoSyncPort"
        Me.txtPoSyncPort.Size = New System.Drawing.Size(47, 20)
        Me.txtPoSyncPort.TabIndex = 5
        '
        'chkPoSyncDistributor
        '
        Me.chkPoSyncDistributor.AutoSize = True
        Me.chkPoSyncDistributor.Location = New System.Drawing.Point(19, 38)
        Me.chkPoSyncDistributor.Name = "chkPoSyncDistributor"
        Me.chkPoSyncDistributor.Size = New System.Drawing.Size(194, 17)
        Me.chkPoSyncDistributor.TabIndex = 6
        Me.chkPoSyncDistributor.Text = "This is a distributor (reflector) station"
        Me.chkPoSyncDistributor.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.chkPoSyncOnlyKnown)
        Me.GroupBox1.Controls.Add(Me.rboSyncRequestDeny)
        Me.GroupBox1.Controls.Add(Me.rboSyncRequestAllow)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.chkPoSyncTrace)
        Me.GroupBox1.Controls.Add(Me.txtPoSyncIPAddress)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtPoSyncRetryTime)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.chkPoSyncDistributor)
        Me.GroupBox1.Controls.Add(Me.txtPoSyncPort)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtPoSyncPassword)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.chkPoSyncEnable)
        Me.GroupBox1.Location = New System.Drawing.Point(50, 49)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(562, 192)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Controls for this station"
        '
        'chkPoSyncOnlyKnown
        '
        Me.chkPoSyncOnlyKnown.AutoSize = True
        Me.chkPoSyncOnlyKnown.Location = New System.Drawing.Point(19, 72)
        Me.chkPoSyncOnlyKnown.Name = "chkPoSyncOnlyKnown"
        Me.chkPoSyncOnlyKnown.Size = New System.Drawing.Size(306, 17)
        Me.chkPoSyncOnlyKnown.TabIndex = 17
        Me.chkPoSyncOnlyKnown.Text = "Only allow connections from stations in the station list below"
        Me.chkPoSyncOnlyKnown.UseVisualStyleBackColor = True
        '
        'rboSyncRequestDeny
        '
        Me.rboSyncRequestDeny.AutoSize = True
        Me.rboSyncRequestDeny.Location = New System.Drawing.Point(350, 166)
        Me.rboSyncRequestDeny.Name = "rboSyncRequestDeny"
        Me.rboSyncRequestDeny.Size = New System.Drawing.Size(50, 17)
        Me.rboSyncRequestDeny.TabIndex = 16
        Me.rboSyncRequestDeny.TabStop = True
        Me.rboSyncRequestDeny.Text = "Deny"
        Me.rboSyncRequestDeny.UseVisualStyleBackColor = True
        '
        'rboSyncRequestAllow
        '
        Me.rboSyncRequestAllow.AutoSize = True
        Me.rboSyncRequestAllow.Location = New System.Drawing.Point(298, 166)
        Me.rboSyncRequestAllow.Name = "rboSyncRequestAllow"
        Me.rboSyncRequestAllow.Size = New System.Drawing.Size(50, 17)
        Me.rboSyncRequestAllow.TabIndex = 15
        Me.rboSyncRequestAllow.TabStop = True
        Me.rboSyncRequestAllow.Text = "Allow"
        Me.rboSyncRequestAllow.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(19, 167)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(278, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Allow other stations to request we start syncing with them:"
        '
        'chkPoSyncTrace
        '
        Me.chkPoSyncTrace.AutoSize = True
        Me.chkPoSyncTrace.Location = New System.Drawing.Point(19, 55)
        Me.chkPoSyncTrace.Name = "chkPoSyncTrace"
        Me.chkPoSyncTrace.Size = New System.Drawing.Size(126, 17)
        Me.chkPoSyncTrace.TabIndex = 13
        Me.chkPoSyncTrace.Text = "Log details of actions"
        Me.chkPoSyncTrace.UseVisualStyleBackColor = True
        '
        'txtPoSyncIPAddress
        '
        Me.txtPoSyncIPAddress.Location = New System.Drawing.Point(256, 119)
        Me.txtPoSyncIPAddress.Name = "txtPoSyncIPAddress"
        Me.txtPoSyncIPAddress.Size = New System.Drawing.Size(113, 20)
        Me.txtPoSyncIPAddress.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(19, 121)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(238, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "IP address to listen on (leave blank for localhost):"
        '
        'txtPoSyncRetryTime
        '
        Me.txtPoSyncRetryTime.Location = New System.Drawing.Point(120, 142)
        Me.txtPoSyncRetryTime.Name = "txtPoSyncRetryTime"
        Me.txtPoSyncRetryTime.Size = New System.Drawing.Size(45, 20)
        Me.txtPoSyncRetryTime.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(19, 144)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(102, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Retry time (minutes):"
        '
        'grdSyncStationList
        '
        Me.grdSyncStationList.AllowUserToAddRows = False
        Me.grdSyncStationList.AllowUserToDeleteRows = False
        Me.grdSyncStationList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdSyncStationList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colEnable, Me.colCallsign, Me.colNumPending, Me.colNumTries, Me.colLastTry, Me.colLastSuccess, Me.colLastIncoming, Me.colAddress, Me.colPort, Me.colPassword, Me.colLatitude, Me.colLongitude, Me.colNote})
        Me.grdSyncStationList.Location = New System.Drawing.Point(37, 261)
        Me.grdSyncStationList.MultiSelect = False
        Me.grdSyncStationList.Name = "grdSyncStationList"
        Me.grdSyncStationList.RowHeadersVisible = False
        Me.grdSyncStationList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdSyncStationList.Size = New System.Drawing.Size(628, 194)
        Me.grdSyncStationList.TabIndex = 8
        '
        'colEnable
        '
        Me.colEnable.HeaderText = "Enable"
        Me.colEnable.Name = "colEnable"
        Me.colEnable.Width = 50
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "Callsign"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 75
        '
        'colNumPending
        '
        Me.colNumPending.HeaderText = "# Pending"
        Me.colNumPending.Name = "colNumPending"
        Me.colNumPending.ReadOnly = True
        Me.colNumPending.Width = 65
        '
        'colNumTries
        '
        Me.colNumTries.HeaderText = "# Tries"
        Me.colNumTries.Name = "colNumTries"
        Me.colNumTries.ReadOnly = True
        Me.colNumTries.Width = 50
        '
        'colLastTry
        '
        Me.colLastTry.HeaderText = "Last Try"
        Me.colLastTry.Name = "colLastTry"
        Me.colLastTry.ReadOnly = True
        '
        'colLastSuccess
        '
        Me.colLastSuccess.HeaderText = "Last Success"
        Me.colLastSuccess.Name = "colLastSuccess"
        Me.colLastSuccess.ReadOnly = True
        '
        'colLastIncoming
        '
        Me.colLastIncoming.HeaderText = "Last Incoming"
        Me.colLastIncoming.Name = "colLastIncoming"
        Me.colLastIncoming.ReadOnly = True
        '
        'colAddress
        '
        Me.colAddress.HeaderText = "Address"
        Me.colAddress.Name = "colAddress"
        Me.colAddress.ReadOnly = True
        Me.colAddress.Width = 200
        '
        'colPort
        '
        Me.colPort.HeaderText = "Port"
        Me.colPort.Name = "colPort"
        Me.colPort.ReadOnly = True
        Me.colPort.Width = 40
        '
        'colPassword
        '
        Me.colPassword.HeaderText = "Password"
        Me.colPassword.Name = "colPassword"
        Me.colPassword.ReadOnly = True
        '
        'colLatitude
        '
        Me.colLatitude.HeaderText = "Latitude"
        Me.colLatitude.Name = "colLatitude"
        Me.colLatitude.ReadOnly = True
        Me.colLatitude.Width = 65
        '
        'colLongitude
        '
        Me.colLongitude.HeaderText = "Longitude"
        Me.colLongitude.Name = "colLongitude"
        Me.colLongitude.ReadOnly = True
        Me.colLongitude.Width = 65
        '
        'colNote
        '
        Me.colNote.HeaderText = "Note"
        Me.colNote.Name = "colNote"
        Me.colNote.ReadOnly = True
        Me.colNote.Width = 200
        '
        'btnPoSyncAdd
        '
        Me.btnPoSyncAdd.Location = New System.Drawing.Point(38, 477)
        Me.btnPoSyncAdd.Name = "btnPoSyncAdd"
        Me.btnPoSyncAdd.Size = New System.Drawing.Size(92, 25)
        Me.btnPoSyncAdd.TabIndex = 9
        Me.btnPoSyncAdd.Text = "Add station"
        Me.btnPoSyncAdd.UseVisualStyleBackColor = True
        '
        'PoSyncRemoveStation
        '
        Me.PoSyncRemoveStation.Location = New System.Drawing.Point(145, 477)
        Me.PoSyncRemoveStation.Name = "PoSyncRemoveStation"
        Me.PoSyncRemoveStation.Size = New System.Drawing.Size(92, 25)
        Me.PoSyncRemoveStation.TabIndex = 10
        Me.PoSyncRemoveStation.Text = "Remove station"
        Me.PoSyncRemoveStation.UseVisualStyleBackColor = True
        '
        'PoSyncEditStation
        '
        Me.PoSyncEditStation.Location = New System.Drawing.Point(252, 477)
        Me.PoSyncEditStation.Name = "PoSyncEditStation"
        Me.PoSyncEditStation.Size = New System.Drawing.Size(92, 25)
        Me.PoSyncEditStation.TabIndex = 11
        Me.PoSyncEditStation.Text = "Edit station"
        Me.PoSyncEditStation.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(213, 520)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(100, 27)
        Me.btnSave.TabIndex = 12
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(392, 520)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 27)
        Me.btnCancel.TabIndex = 13
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnTestConnection
        '
        Me.btnTestConnection.Location = New System.Drawing.Point(359, 477)
        Me.btnTestConnection.Name = "btnTestConnection"
        Me.btnTestConnection.Size = New System.Drawing.Size(92, 25)
        Me.btnTestConnection.TabIndex = 14
        Me.btnTestConnection.Text = "Test connection"
        Me.btnTestConnection.UseVisualStyleBackColor = True
        '
        'btnClearPendingMessages
        '
        Me.btnClearPendingMessages.Location = New System.Drawing.Point(466, 477)
        Me.btnClearPendingMessages.Name = "btnClearPendingMessages"
        Me.btnClearPendingMessages.Size = New System.Drawing.Size(92, 25)
        Me.btnClearPendingMessages.TabIndex = 15
        Me.btnClearPendingMessages.Text = "Clear pending"
        Me.btnClearPendingMessages.UseVisualStyleBackColor = True
        '
        'btnRequestSync
        '
        Me.btnRequestSync.Location = New System.Drawing.Point(573, 477)
        Me.btnRequestSync.Name = "btnRequestSync"
        Me.btnRequestSync.Size = New System.Drawing.Size(92, 25)
        Me.btnRequestSync.TabIndex = 16
        Me.btnRequestSync.Text = "Request sync"
        Me.btnRequestSync.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(453, 123)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(91, 13)
        Me.Label7.TabIndex = 18
        Me.Label7.Text = "(8780 is standard)"
        '
        'DialogPostOficeSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(704, 568)
        Me.Controls.Add(Me.btnRequestSync)
        Me.Controls.Add(Me.btnClearPendingMessages)
        Me.Controls.Add(Me.btnTestConnection)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.PoSyncEditStation)
        Me.Controls.Add(Me.PoSyncRemoveStation)
        Me.Controls.Add(Me.btnPoSyncAdd)
        Me.Controls.Add(Me.grdSyncStationList)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogPostOficeSync"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Message Synchronization"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.grdSyncStationList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkPoSyncEnable As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPoSyncPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPoSyncPort As System.Windows.Forms.TextBox
    Friend WithEvents chkPoSyncDistributor As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents grdSyncStationList As System.Windows.Forms.DataGridView
    Friend WithEvents btnPoSyncAdd As System.Windows.Forms.Button
    Friend WithEvents PoSyncRemoveStation As System.Windows.Forms.Button
    Friend WithEvents PoSyncEditStation As System.Windows.Forms.Button
    Friend WithEvents txtPoSyncRetryTime As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnTestConnection As System.Windows.Forms.Button
    Friend WithEvents txtPoSyncIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkPoSyncTrace As System.Windows.Forms.CheckBox
    Friend WithEvents btnClearPendingMessages As System.Windows.Forms.Button
    Friend WithEvents btnRequestSync As System.Windows.Forms.Button
    Friend WithEvents rboSyncRequestDeny As System.Windows.Forms.RadioButton
    Friend WithEvents rboSyncRequestAllow As System.Windows.Forms.RadioButton
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkPoSyncOnlyKnown As System.Windows.Forms.CheckBox
    Friend WithEvents colEnable As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNumPending As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNumTries As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastTry As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastSuccess As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastIncoming As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAddress As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPort As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPassword As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLatitude As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLongitude As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNote As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label7 As Label
End Class
