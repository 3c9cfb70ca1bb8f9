<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogConnectionControl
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogConnectionControl))
        Me.grpConnections = New System.Windows.Forms.GroupBox()
        Me.lblMaxConnectionTime = New System.Windows.Forms.Label()
        Me.txtMaxConnectionTime = New System.Windows.Forms.TextBox()
        Me.lblMaxIdleTime = New System.Windows.Forms.Label()
        Me.txtMaxIdleTime = New System.Windows.Forms.TextBox()
        Me.lblInternetTimeout = New System.Windows.Forms.Label()
        Me.txtInternetTimeout = New System.Windows.Forms.TextBox()
        Me.grpRadio = New System.Windows.Forms.GroupBox()
        Me.lblBusyBaseTimeout = New System.Windows.Forms.Label()
        Me.txtBusyBaseTimeout = New System.Windows.Forms.TextBox()
        Me.lblBusyIncTimeout = New System.Windows.Forms.Label()
        Me.txtBusyIncTimeout = New System.Windows.Forms.TextBox()
        Me.lblUnreachableBaseTimeout = New System.Windows.Forms.Label()
        Me.txtUnreachableBaseTimeout = New System.Windows.Forms.TextBox()
        Me.lblUnreachableIncTimeout = New System.Windows.Forms.Label()
        Me.txtUnreachableIncTimeout = New System.Windows.Forms.TextBox()
        Me.lblDelayAfterSendOrReceive = New System.Windows.Forms.Label()
        Me.txtDelayAfterSendOrReceive = New System.Windows.Forms.TextBox()
        Me.lblManualStopTime = New System.Windows.Forms.Label()
        Me.txtManualStopTime = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpConnections.SuspendLayout()
        Me.grpRadio.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpConnections
        '
        Me.grpConnections.Controls.Add(Me.txtInternetTimeout)
        Me.grpConnections.Controls.Add(Me.lblInternetTimeout)
        Me.grpConnections.Controls.Add(Me.txtMaxIdleTime)
        Me.grpConnections.Controls.Add(Me.lblMaxIdleTime)
        Me.grpConnections.Controls.Add(Me.txtMaxConnectionTime)
        Me.grpConnections.Controls.Add(Me.lblMaxConnectionTime)
        Me.grpConnections.Location = New System.Drawing.Point(12, 12)
        Me.grpConnections.Name = "grpConnections"
        Me.grpConnections.Size = New System.Drawing.Size(396, 105)
        Me.grpConnections.TabIndex = 0
        Me.grpConnections.TabStop = False
        Me.grpConnections.Text = "Incoming connections and Internet access"
        '
        'lblMaxConnectionTime
        '
        Me.lblMaxConnectionTime.AutoSize = True
        Me.lblMaxConnectionTime.Location = New System.Drawing.Point(15, 28)
        Me.lblMaxConnectionTime.Name = "lblMaxConnectionTime"
        Me.lblMaxConnectionTime.Size = New System.Drawing.Size(204, 13)
        Me.lblMaxConnectionTime.TabIndex = 1
        Me.lblMaxConnectionTime.Text = "Maximum connection time (minutes):"
        '
        'txtMaxConnectionTime
        '
        Me.txtMaxConnectionTime.Location = New System.Drawing.Point(300, 25)
        Me.txtMaxConnectionTime.Name = "txtMaxConnectionTime"
        Me.txtMaxConnectionTime.Size = New System.Drawing.Size(70, 20)
        Me.txtMaxConnectionTime.TabIndex = 2
        '
        'lblMaxIdleTime
        '
        Me.lblMaxIdleTime.AutoSize = True
        Me.lblMaxIdleTime.Location = New System.Drawing.Point(15, 53)
        Me.lblMaxIdleTime.Name = "lblMaxIdleTime"
        Me.lblMaxIdleTime.Size = New System.Drawing.Size(168, 13)
        Me.lblMaxIdleTime.TabIndex = 3
        Me.lblMaxIdleTime.Text = "Maximum idle time (minutes):"
        '
        'txtMaxIdleTime
        '
        Me.txtMaxIdleTime.Location = New System.Drawing.Point(300, 50)
        Me.txtMaxIdleTime.Name = "txtMaxIdleTime"
        Me.txtMaxIdleTime.Size = New System.Drawing.Size(70, 20)
        Me.txtMaxIdleTime.TabIndex = 4
        '
        'lblInternetTimeout
        '
        Me.lblInternetTimeout.AutoSize = True
        Me.lblInternetTimeout.Location = New System.Drawing.Point(15, 78)
        Me.lblInternetTimeout.Name = "lblInternetTimeout"
        Me.lblInternetTimeout.Size = New System.Drawing.Size(162, 13)
        Me.lblInternetTimeout.TabIndex = 5
        Me.lblInternetTimeout.Text = "Internet timeout (seconds):"
        '
        'txtInternetTimeout
        '
        Me.txtInternetTimeout.Location = New System.Drawing.Point(300, 75)
        Me.txtInternetTimeout.Name = "txtInternetTimeout"
        Me.txtInternetTimeout.Size = New System.Drawing.Size(70, 20)
        Me.txtInternetTimeout.TabIndex = 6
        '
        'grpRadio
        '
        Me.grpRadio.Controls.Add(Me.txtManualStopTime)
        Me.grpRadio.Controls.Add(Me.lblManualStopTime)
        Me.grpRadio.Controls.Add(Me.txtDelayAfterSendOrReceive)
        Me.grpRadio.Controls.Add(Me.lblDelayAfterSendOrReceive)
        Me.grpRadio.Controls.Add(Me.txtUnreachableIncTimeout)
        Me.grpRadio.Controls.Add(Me.lblUnreachableIncTimeout)
        Me.grpRadio.Controls.Add(Me.txtUnreachableBaseTimeout)
        Me.grpRadio.Controls.Add(Me.lblUnreachableBaseTimeout)
        Me.grpRadio.Controls.Add(Me.txtBusyIncTimeout)
        Me.grpRadio.Controls.Add(Me.lblBusyIncTimeout)
        Me.grpRadio.Controls.Add(Me.txtBusyBaseTimeout)
        Me.grpRadio.Controls.Add(Me.lblBusyBaseTimeout)
        Me.grpRadio.Location = New System.Drawing.Point(12, 125)
        Me.grpRadio.Name = "grpRadio"
        Me.grpRadio.Size = New System.Drawing.Size(396, 180)
        Me.grpRadio.TabIndex = 7
        Me.grpRadio.TabStop = False
        Me.grpRadio.Text = "Radio forwarding holds and delays (seconds)"
        '
        'lblBusyBaseTimeout
        '
        Me.lblBusyBaseTimeout.AutoSize = True
        Me.lblBusyBaseTimeout.Location = New System.Drawing.Point(15, 28)
        Me.lblBusyBaseTimeout.Name = "lblBusyBaseTimeout"
        Me.lblBusyBaseTimeout.Size = New System.Drawing.Size(156, 13)
        Me.lblBusyBaseTimeout.TabIndex = 8
        Me.lblBusyBaseTimeout.Text = "Busy RMS hold, first time:"
        '
        'txtBusyBaseTimeout
        '
        Me.txtBusyBaseTimeout.Location = New System.Drawing.Point(300, 25)
        Me.txtBusyBaseTimeout.Name = "txtBusyBaseTimeout"
        Me.txtBusyBaseTimeout.Size = New System.Drawing.Size(70, 20)
        Me.txtBusyBaseTimeout.TabIndex = 9
        '
        'lblBusyIncTimeout
        '
        Me.lblBusyIncTimeout.AutoSize = True
        Me.lblBusyIncTimeout.Location = New System.Drawing.Point(15, 53)
        Me.lblBusyIncTimeout.Name = "lblBusyIncTimeout"
        Me.lblBusyIncTimeout.Size = New System.Drawing.Size(192, 13)
        Me.lblBusyIncTimeout.TabIndex = 10
        Me.lblBusyIncTimeout.Text = "Busy RMS hold, added per repeat:"
        '
        'txtBusyIncTimeout
        '
        Me.txtBusyIncTimeout.Location = New System.Drawing.Point(300, 50)
        Me.txtBusyIncTimeout.Name = "txtBusyIncTimeout"
        Me.txtBusyIncTimeout.Size = New System.Drawing.Size(70, 20)
        Me.txtBusyIncTimeout.TabIndex = 11
        '
        'lblUnreachableBaseTimeout
        '
        Me.lblUnreachableBaseTimeout.AutoSize = True
        Me.lblUnreachableBaseTimeout.Location = New System.Drawing.Point(15, 78)
        Me.lblUnreachableBaseTimeout.Name = "lblUnreachableBaseTimeout"
        Me.lblUnreachableBaseTimeout.Size = New System.Drawing.Size(198, 13)
        Me.lblUnreachableBaseTimeout.TabIndex = 12
        Me.lblUnreachableBaseTimeout.Text = "Unreachable RMS hold, first time:"
        '
        'txtUnreachableBaseTimeout
        '
        Me.txtUnreachableBaseTimeout.Location = New System.Drawing.Point(300, 75)
        Me.txtUnreachableBaseTimeout.Name = "txtUnreachableBaseTimeout"
        Me.txtUnreachableBaseTimeout.Size = New System.Drawing.Size(70, 20)
        Me.txtUnreachableBaseTimeout.TabIndex = 13
        '
        'lblUnreachableIncTimeout
        '
        Me.lblUnreachableIncTimeout.AutoSize = True
        Me.lblUnreachableIncTimeout.Location = New System.Drawing.Point(15, 103)
        Me.lblUnreachableIncTimeout.Name = "lblUnreachableIncTimeout"
        Me.lblUnreachableIncTimeout.Size = New System.Drawing.Size(234, 13)
        Me.lblUnreachableIncTimeout.TabIndex = 14
        Me.lblUnreachableIncTimeout.Text = "Unreachable RMS hold, added per repeat:"
        '
        'txtUnreachableIncTimeout
        '
        Me.txtUnreachableIncTimeout.Location = New System.Drawing.Point(300, 100)
        Me.txtUnreachableIncTimeout.Name = "txtUnreachableIncTimeout"
        Me.txtUnreachableIncTimeout.Size = New System.Drawing.Size(70, 20)
        Me.txtUnreachableIncTimeout.TabIndex = 15
        '
        'lblDelayAfterSendOrReceive
        '
        Me.lblDelayAfterSendOrReceive.AutoSize = True
        Me.lblDelayAfterSendOrReceive.Location = New System.Drawing.Point(15, 128)
        Me.lblDelayAfterSendOrReceive.Name = "lblDelayAfterSendOrReceive"
        Me.lblDelayAfterSendOrReceive.Size = New System.Drawing.Size(180, 13)
        Me.lblDelayAfterSendOrReceive.TabIndex = 16
        Me.lblDelayAfterSendOrReceive.Text = "Delay after a send or receive:"
        '
        'txtDelayAfterSendOrReceive
        '
        Me.txtDelayAfterSendOrReceive.Location = New System.Drawing.Point(300, 125)
        Me.txtDelayAfterSendOrReceive.Name = "txtDelayAfterSendOrReceive"
        Me.txtDelayAfterSendOrReceive.Size = New System.Drawing.Size(70, 20)
        Me.txtDelayAfterSendOrReceive.TabIndex = 17
        '
        'lblManualStopTime
        '
        Me.lblManualStopTime.AutoSize = True
        Me.lblManualStopTime.Location = New System.Drawing.Point(15, 153)
        Me.lblManualStopTime.Name = "lblManualStopTime"
        Me.lblManualStopTime.Size = New System.Drawing.Size(156, 13)
        Me.lblManualStopTime.TabIndex = 18
        Me.lblManualStopTime.Text = "Delay after a manual stop:"
        '
        'txtManualStopTime
        '
        Me.txtManualStopTime.Location = New System.Drawing.Point(300, 150)
        Me.txtManualStopTime.Name = "txtManualStopTime"
        Me.txtManualStopTime.Size = New System.Drawing.Size(70, 20)
        Me.txtManualStopTime.TabIndex = 19
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(110, 318)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(90, 25)
        Me.btnSave.TabIndex = 20
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(220, 318)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 25)
        Me.btnCancel.TabIndex = 21
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'DialogConnectionControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(420, 355)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.grpRadio)
        Me.Controls.Add(Me.grpConnections)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogConnectionControl"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Connection Timing Control"
        Me.grpConnections.ResumeLayout(False)
        Me.grpConnections.PerformLayout()
        Me.grpRadio.ResumeLayout(False)
        Me.grpRadio.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpConnections As System.Windows.Forms.GroupBox
    Friend WithEvents lblMaxConnectionTime As System.Windows.Forms.Label
    Friend WithEvents txtMaxConnectionTime As System.Windows.Forms.TextBox
    Friend WithEvents lblMaxIdleTime As System.Windows.Forms.Label
    Friend WithEvents txtMaxIdleTime As System.Windows.Forms.TextBox
    Friend WithEvents lblInternetTimeout As System.Windows.Forms.Label
    Friend WithEvents txtInternetTimeout As System.Windows.Forms.TextBox
    Friend WithEvents grpRadio As System.Windows.Forms.GroupBox
    Friend WithEvents lblBusyBaseTimeout As System.Windows.Forms.Label
    Friend WithEvents txtBusyBaseTimeout As System.Windows.Forms.TextBox
    Friend WithEvents lblBusyIncTimeout As System.Windows.Forms.Label
    Friend WithEvents txtBusyIncTimeout As System.Windows.Forms.TextBox
    Friend WithEvents lblUnreachableBaseTimeout As System.Windows.Forms.Label
    Friend WithEvents txtUnreachableBaseTimeout As System.Windows.Forms.TextBox
    Friend WithEvents lblUnreachableIncTimeout As System.Windows.Forms.Label
    Friend WithEvents txtUnreachableIncTimeout As System.Windows.Forms.TextBox
    Friend WithEvents lblDelayAfterSendOrReceive As System.Windows.Forms.Label
    Friend WithEvents txtDelayAfterSendOrReceive As System.Windows.Forms.TextBox
    Friend WithEvents lblManualStopTime As System.Windows.Forms.Label
    Friend WithEvents txtManualStopTime As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
