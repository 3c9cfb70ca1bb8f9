<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogLocalUsers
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogLocalUsers))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtTimeToLive = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnPurgeAllLocalUsers = New System.Windows.Forms.Button()
        Me.btnLocalUserRemove = New System.Windows.Forms.Button()
        Me.btnLocalUserAdd = New System.Windows.Forms.Button()
        Me.lstLocalUsers = New System.Windows.Forms.ListBox()
        Me.chkAutoAddLocalUsers = New System.Windows.Forms.CheckBox()
        Me.chkHoldLocalUserMail = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(489, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = """Local Users"" are accounts whose mail is to be managed on this RMS rather than a CM" &
    "S"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.txtTimeToLive)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.btnPurgeAllLocalUsers)
        Me.GroupBox3.Controls.Add(Me.btnLocalUserRemove)
        Me.GroupBox3.Controls.Add(Me.btnLocalUserAdd)
        Me.GroupBox3.Controls.Add(Me.lstLocalUsers)
        Me.GroupBox3.Location = New System.Drawing.Point(114, 152)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(279, 314)
        Me.GroupBox3.TabIndex = 19
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Local Users"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(65, 37)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(156, 13)
        Me.Label2.TabIndex = 180
        Me.Label2.Text = "(Specify 0 to prevent expiration)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(175, 19)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(98, 13)
        Me.Label7.TabIndex = 179
        Me.Label7.Text = "days after last seen"
        '
        'txtTimeToLive
        '
        Me.txtTimeToLive.Location = New System.Drawing.Point(135, 16)
        Me.txtTimeToLive.Name = "txtTimeToLive"
        Me.txtTimeToLive.Size = New System.Drawing.Size(39, 20)
        Me.txtTimeToLive.TabIndex = 178
        Me.txtTimeToLive.Text = "21"
        Me.txtTimeToLive.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 19)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(127, 13)
        Me.Label6.TabIndex = 177
        Me.Label6.Text = "Keep local users listed for"
        '
        'btnPurgeAllLocalUsers
        '
        Me.btnPurgeAllLocalUsers.Location = New System.Drawing.Point(182, 269)
        Me.btnPurgeAllLocalUsers.Name = "btnPurgeAllLocalUsers"
        Me.btnPurgeAllLocalUsers.Size = New System.Drawing.Size(76, 23)
        Me.btnPurgeAllLocalUsers.TabIndex = 20
        Me.btnPurgeAllLocalUsers.Text = "Remove All"
        Me.btnPurgeAllLocalUsers.UseVisualStyleBackColor = True
        '
        'btnLocalUserRemove
        '
        Me.btnLocalUserRemove.Location = New System.Drawing.Point(98, 269)
        Me.btnLocalUserRemove.Name = "btnLocalUserRemove"
        Me.btnLocalUserRemove.Size = New System.Drawing.Size(76, 23)
        Me.btnLocalUserRemove.TabIndex = 17
        Me.btnLocalUserRemove.Text = "Remove"
        Me.btnLocalUserRemove.UseVisualStyleBackColor = True
        '
        'btnLocalUserAdd
        '
        Me.btnLocalUserAdd.Location = New System.Drawing.Point(14, 269)
        Me.btnLocalUserAdd.Name = "btnLocalUserAdd"
        Me.btnLocalUserAdd.Size = New System.Drawing.Size(76, 23)
        Me.btnLocalUserAdd.TabIndex = 16
        Me.btnLocalUserAdd.Text = "Add"
        Me.btnLocalUserAdd.UseVisualStyleBackColor = True
        '
        'lstLocalUsers
        '
        Me.lstLocalUsers.FormattingEnabled = True
        Me.lstLocalUsers.Location = New System.Drawing.Point(43, 62)
        Me.lstLocalUsers.Name = "lstLocalUsers"
        Me.lstLocalUsers.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstLocalUsers.Size = New System.Drawing.Size(191, 186)
        Me.lstLocalUsers.TabIndex = 15
        '
        'chkAutoAddLocalUsers
        '
        Me.chkAutoAddLocalUsers.AutoSize = True
        Me.chkAutoAddLocalUsers.Location = New System.Drawing.Point(27, 22)
        Me.chkAutoAddLocalUsers.Name = "chkAutoAddLocalUsers"
        Me.chkAutoAddLocalUsers.Size = New System.Drawing.Size(283, 17)
        Me.chkAutoAddLocalUsers.TabIndex = 20
        Me.chkAutoAddLocalUsers.Text = "Automatically add Packet && Telnet users as local users"
        Me.chkAutoAddLocalUsers.UseVisualStyleBackColor = True
        '
        'chkHoldLocalUserMail
        '
        Me.chkHoldLocalUserMail.AutoSize = True
        Me.chkHoldLocalUserMail.Location = New System.Drawing.Point(27, 44)
        Me.chkHoldLocalUserMail.Name = "chkHoldLocalUserMail"
        Me.chkHoldLocalUserMail.Size = New System.Drawing.Size(376, 17)
        Me.chkHoldLocalUserMail.TabIndex = 21
        Me.chkHoldLocalUserMail.Text = "Hold messages for Local Users for local pickup -- Do not upload or forward"
        Me.chkHoldLocalUserMail.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkHoldLocalUserMail)
        Me.GroupBox1.Controls.Add(Me.chkAutoAddLocalUsers)
        Me.GroupBox1.Location = New System.Drawing.Point(37, 51)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(411, 77)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Options for Local Users"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(118, 490)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(103, 33)
        Me.btnSave.TabIndex = 23
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(285, 490)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(103, 33)
        Me.btnCancel.TabIndex = 24
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'DialogLocalUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(507, 545)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogLocalUsers"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Set and Control Local Users"
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtTimeToLive As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnPurgeAllLocalUsers As System.Windows.Forms.Button
    Friend WithEvents btnLocalUserRemove As System.Windows.Forms.Button
    Friend WithEvents btnLocalUserAdd As System.Windows.Forms.Button
    Friend WithEvents lstLocalUsers As System.Windows.Forms.ListBox
    Friend WithEvents chkAutoAddLocalUsers As System.Windows.Forms.CheckBox
    Friend WithEvents chkHoldLocalUserMail As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label2 As Label
End Class
