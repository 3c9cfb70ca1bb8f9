<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Attachments
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Attachments))
        Me.lstAttachments = New System.Windows.Forms.ListBox()
        Me.mnuAttachment = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuClose = New System.Windows.Forms.MenuItem()
        Me.mnuView = New System.Windows.Forms.MenuItem()
        Me.mnuCopy = New System.Windows.Forms.MenuItem()
        Me.SuspendLayout()
        '
        'lstAttachments
        '
        Me.lstAttachments.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstAttachments.Location = New System.Drawing.Point(0, 0)
        Me.lstAttachments.Name = "lstAttachments"
        Me.lstAttachments.Size = New System.Drawing.Size(292, 149)
        Me.lstAttachments.TabIndex = 0
        '
        'mnuAttachment
        '
        Me.mnuAttachment.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuClose, Me.mnuView, Me.mnuCopy})
        '
        'mnuClose
        '
        Me.mnuClose.Index = 0
        Me.mnuClose.Text = "Close"
        '
        'mnuView
        '
        Me.mnuView.Index = 1
        Me.mnuView.Text = "Run/View"
        '
        'mnuCopy
        '
        Me.mnuCopy.Index = 2
        Me.mnuCopy.Text = "Copy"
        '
        'Attachments
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 149)
        Me.Controls.Add(Me.lstAttachments)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mnuAttachment
        Me.Name = "Attachments"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Message Attachments"
        Me.ResumeLayout(False)

    End Sub

End Class
