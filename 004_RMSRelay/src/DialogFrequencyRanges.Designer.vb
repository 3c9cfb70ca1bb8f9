<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogFrequencyRanges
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogFrequencyRanges))
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.lblAllowed = New System.Windows.Forms.Label()
        Me.txtAllowed = New System.Windows.Forms.TextBox()
        Me.lblExcluded = New System.Windows.Forms.Label()
        Me.txtExcluded = New System.Windows.Forms.TextBox()
        Me.lblP3P4 = New System.Windows.Forms.Label()
        Me.txtP3P4 = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblInstructions
        '
        Me.lblInstructions.AutoSize = True
        Me.lblInstructions.Location = New System.Drawing.Point(12, 12)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(516, 13)
        Me.lblInstructions.TabIndex = 0
        Me.lblInstructions.Text = "One range per line, in kHz, as low-high (for example 7025-7125), within 1000 to 72000."
        '
        'lblAllowed
        '
        Me.lblAllowed.AutoSize = True
        Me.lblAllowed.Location = New System.Drawing.Point(12, 40)
        Me.lblAllowed.Name = "lblAllowed"
        Me.lblAllowed.Size = New System.Drawing.Size(174, 13)
        Me.lblAllowed.TabIndex = 1
        Me.lblAllowed.Text = "Allowed (if any, only these):"
        '
        'txtAllowed
        '
        Me.txtAllowed.AcceptsReturn = True
        Me.txtAllowed.Multiline = True
        Me.txtAllowed.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtAllowed.Location = New System.Drawing.Point(12, 58)
        Me.txtAllowed.Name = "txtAllowed"
        Me.txtAllowed.Size = New System.Drawing.Size(170, 220)
        Me.txtAllowed.TabIndex = 2
        '
        'lblExcluded
        '
        Me.lblExcluded.AutoSize = True
        Me.lblExcluded.Location = New System.Drawing.Point(195, 40)
        Me.lblExcluded.Name = "lblExcluded"
        Me.lblExcluded.Size = New System.Drawing.Size(132, 13)
        Me.lblExcluded.TabIndex = 3
        Me.lblExcluded.Text = "Excluded (never used):"
        '
        'txtExcluded
        '
        Me.txtExcluded.AcceptsReturn = True
        Me.txtExcluded.Multiline = True
        Me.txtExcluded.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtExcluded.Location = New System.Drawing.Point(195, 58)
        Me.txtExcluded.Name = "txtExcluded"
        Me.txtExcluded.Size = New System.Drawing.Size(170, 220)
        Me.txtExcluded.TabIndex = 4
        '
        'lblP3P4
        '
        Me.lblP3P4.AutoSize = True
        Me.lblP3P4.Location = New System.Drawing.Point(378, 40)
        Me.lblP3P4.Name = "lblP3P4"
        Me.lblP3P4.Size = New System.Drawing.Size(192, 13)
        Me.lblP3P4.TabIndex = 5
        Me.lblP3P4.Text = "Pactor 3/4 (elsewhere Pactor 2):"
        '
        'txtP3P4
        '
        Me.txtP3P4.AcceptsReturn = True
        Me.txtP3P4.Multiline = True
        Me.txtP3P4.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtP3P4.Location = New System.Drawing.Point(378, 58)
        Me.txtP3P4.Name = "txtP3P4"
        Me.txtP3P4.Size = New System.Drawing.Size(170, 220)
        Me.txtP3P4.TabIndex = 6
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(175, 292)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(90, 25)
        Me.btnSave.TabIndex = 7
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(295, 292)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 25)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'DialogFrequencyRanges
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(560, 330)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtP3P4)
        Me.Controls.Add(Me.lblP3P4)
        Me.Controls.Add(Me.txtExcluded)
        Me.Controls.Add(Me.lblExcluded)
        Me.Controls.Add(Me.txtAllowed)
        Me.Controls.Add(Me.lblAllowed)
        Me.Controls.Add(Me.lblInstructions)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogFrequencyRanges"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Frequency Restrictions"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents lblAllowed As System.Windows.Forms.Label
    Friend WithEvents txtAllowed As System.Windows.Forms.TextBox
    Friend WithEvents lblExcluded As System.Windows.Forms.Label
    Friend WithEvents txtExcluded As System.Windows.Forms.TextBox
    Friend WithEvents lblP3P4 As System.Windows.Forms.Label
    Friend WithEvents txtP3P4 As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
