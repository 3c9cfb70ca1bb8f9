Imports System.ComponentModel
Imports System.Windows.Forms

Partial Class Attachments
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (Not (components) Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Attachments))
        Me.lstAttachments = New System.Windows.Forms.ListBox
        Me.mnuAttachment = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuClose = New System.Windows.Forms.MenuItem
        Me.mnuView = New System.Windows.Forms.MenuItem
        Me.mnuCopy = New System.Windows.Forms.MenuItem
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
    Friend WithEvents lstAttachments As System.Windows.Forms.ListBox
    Friend WithEvents mnuAttachment As System.Windows.Forms.MainMenu
    Friend WithEvents mnuClose As System.Windows.Forms.MenuItem
    Friend WithEvents mnuView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.MenuItem
End Class
