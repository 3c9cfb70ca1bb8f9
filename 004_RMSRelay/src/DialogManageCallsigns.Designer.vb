<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogManageCallsigns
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogManageCallsigns))
        Me.lstboxCallsigns = New System.Windows.Forms.ListBox()
        Me.btnAddCallsign = New System.Windows.Forms.Button()
        Me.btnEditCallsign = New System.Windows.Forms.Button()
        Me.btnRemoveCallsign = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnFindCallsign = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lstboxCallsigns
        '
        Me.lstboxCallsigns.FormattingEnabled = True
        Me.lstboxCallsigns.Location = New System.Drawing.Point(32, 36)
        Me.lstboxCallsigns.Name = "lstboxCallsigns"
        Me.lstboxCallsigns.Size = New System.Drawing.Size(133, 212)
        Me.lstboxCallsigns.TabIndex = 0
        '
        'btnAddCallsign
        '
        Me.btnAddCallsign.Location = New System.Drawing.Point(209, 103)
        Me.btnAddCallsign.Name = "btnAddCallsign"
        Me.btnAddCallsign.Size = New System.Drawing.Size(98, 26)
        Me.btnAddCallsign.TabIndex = 1
        Me.btnAddCallsign.Text = "Add Callsign"
        Me.btnAddCallsign.UseVisualStyleBackColor = True
        '
        'btnEditCallsign
        '
        Me.btnEditCallsign.Location = New System.Drawing.Point(209, 148)
        Me.btnEditCallsign.Name = "btnEditCallsign"
        Me.btnEditCallsign.Size = New System.Drawing.Size(98, 26)
        Me.btnEditCallsign.TabIndex = 2
        Me.btnEditCallsign.Text = "Edit Callsign"
        Me.btnEditCallsign.UseVisualStyleBackColor = True
        '
        'btnRemoveCallsign
        '
        Me.btnRemoveCallsign.Location = New System.Drawing.Point(209, 193)
        Me.btnRemoveCallsign.Name = "btnRemoveCallsign"
        Me.btnRemoveCallsign.Size = New System.Drawing.Size(98, 26)
        Me.btnRemoveCallsign.TabIndex = 3
        Me.btnRemoveCallsign.Text = "Remove Callsign"
        Me.btnRemoveCallsign.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(50, 270)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(98, 26)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnFindCallsign
        '
        Me.btnFindCallsign.Location = New System.Drawing.Point(209, 58)
        Me.btnFindCallsign.Name = "btnFindCallsign"
        Me.btnFindCallsign.Size = New System.Drawing.Size(98, 26)
        Me.btnFindCallsign.TabIndex = 5
        Me.btnFindCallsign.Text = "Find Callsign"
        Me.btnFindCallsign.UseVisualStyleBackColor = True
        '
        'DialogManageCallsigns
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(336, 314)
        Me.Controls.Add(Me.btnFindCallsign)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnRemoveCallsign)
        Me.Controls.Add(Me.btnEditCallsign)
        Me.Controls.Add(Me.btnAddCallsign)
        Me.Controls.Add(Me.lstboxCallsigns)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogManageCallsigns"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Manage Callsigns"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstboxCallsigns As System.Windows.Forms.ListBox
    Friend WithEvents btnAddCallsign As System.Windows.Forms.Button
    Friend WithEvents btnEditCallsign As System.Windows.Forms.Button
    Friend WithEvents btnRemoveCallsign As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnFindCallsign As System.Windows.Forms.Button
End Class
