<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddMasterRMS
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddMasterRMS))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtRMSCallsign = New System.Windows.Forms.TextBox()
        Me.btnAddRMS = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Master RMS Callsign:"
        '
        'txtRMSCallsign
        '
        Me.txtRMSCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRMSCallsign.Location = New System.Drawing.Point(135, 22)
        Me.txtRMSCallsign.Name = "txtRMSCallsign"
        Me.txtRMSCallsign.Size = New System.Drawing.Size(105, 20)
        Me.txtRMSCallsign.TabIndex = 1
        '
        'btnAddRMS
        '
        Me.btnAddRMS.Location = New System.Drawing.Point(26, 68)
        Me.btnAddRMS.Name = "btnAddRMS"
        Me.btnAddRMS.Size = New System.Drawing.Size(90, 25)
        Me.btnAddRMS.TabIndex = 2
        Me.btnAddRMS.Text = "Add RMS"
        Me.btnAddRMS.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(140, 68)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'AddMasterRMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(257, 113)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnAddRMS)
        Me.Controls.Add(Me.txtRMSCallsign)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "AddMasterRMS"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Master RMS"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtRMSCallsign As System.Windows.Forms.TextBox
    Friend WithEvents btnAddRMS As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
