<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UseBackupIniFile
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UseBackupIniFile))
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUseBackupFile = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbFileDates = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(218, 140)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(101, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUseBackupFile
        '
        Me.btnUseBackupFile.Location = New System.Drawing.Point(87, 140)
        Me.btnUseBackupFile.Name = "btnUseBackupFile"
        Me.btnUseBackupFile.Size = New System.Drawing.Size(101, 23)
        Me.btnUseBackupFile.TabIndex = 10
        Me.btnUseBackupFile.Text = "Use backup file"
        Me.btnUseBackupFile.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(27, 96)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(106, 15)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Select backup file:"
        '
        'cmbFileDates
        '
        Me.cmbFileDates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFileDates.FormattingEnabled = True
        Me.cmbFileDates.Location = New System.Drawing.Point(136, 94)
        Me.cmbFileDates.Name = "cmbFileDates"
        Me.cmbFileDates.Size = New System.Drawing.Size(111, 21)
        Me.cmbFileDates.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(26, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(420, 18)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Backup copies of the .ini file exists. Would you like to use one?"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(26, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(382, 18)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "The .ini file with program parameters is missing or empty."
        '
        'UseBackupIniFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(465, 185)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUseBackupFile)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmbFileDates)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "UseBackupIniFile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Use Backup .ini File"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnCancel As Button
    Friend WithEvents btnUseBackupFile As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents cmbFileDates As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
End Class
