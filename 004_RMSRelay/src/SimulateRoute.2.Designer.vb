<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SimulateRoute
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SimulateRoute))
        Me.txtHour = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnSimulateRoute = New System.Windows.Forms.Button()
        Me.txtRoute = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtMessageSize = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbFromRMS = New System.Windows.Forms.ComboBox()
        Me.cmbToRMS = New System.Windows.Forms.ComboBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtHour
        '
        Me.txtHour.Location = New System.Drawing.Point(163, 51)
        Me.txtHour.Name = "txtHour"
        Me.txtHour.Size = New System.Drawing.Size(29, 20)
        Me.txtHour.TabIndex = 11
        Me.txtHour.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(135, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Hour of day (24 hour UTC):"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(161, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(23, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "To:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "From:"
        '
        'btnSimulateRoute
        '
        Me.btnSimulateRoute.Location = New System.Drawing.Point(157, 111)
        Me.btnSimulateRoute.Name = "btnSimulateRoute"
        Me.btnSimulateRoute.Size = New System.Drawing.Size(134, 29)
        Me.btnSimulateRoute.TabIndex = 3
        Me.btnSimulateRoute.Text = "Compute Route"
        Me.btnSimulateRoute.UseVisualStyleBackColor = True
        '
        'txtRoute
        '
        Me.txtRoute.Location = New System.Drawing.Point(19, 33)
        Me.txtRoute.Multiline = True
        Me.txtRoute.Name = "txtRoute"
        Me.txtRoute.ReadOnly = True
        Me.txtRoute.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtRoute.Size = New System.Drawing.Size(588, 154)
        Me.txtRoute.TabIndex = 13
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtRoute)
        Me.GroupBox1.Location = New System.Drawing.Point(20, 158)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(629, 218)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Computed Route"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(288, 398)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(101, 23)
        Me.btnClose.TabIndex = 15
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtMessageSize)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.cmbFromRMS)
        Me.GroupBox2.Controls.Add(Me.cmbToRMS)
        Me.GroupBox2.Controls.Add(Me.txtHour)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Location = New System.Drawing.Point(20, 11)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(421, 82)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Route Parameters"
        '
        'txtMessageSize
        '
        Me.txtMessageSize.Location = New System.Drawing.Point(320, 51)
        Me.txtMessageSize.Name = "txtMessageSize"
        Me.txtMessageSize.Size = New System.Drawing.Size(65, 20)
        Me.txtMessageSize.TabIndex = 15
        Me.txtMessageSize.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(212, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(108, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Message size (bytes):"
        '
        'cmbFromRMS
        '
        Me.cmbFromRMS.FormattingEnabled = True
        Me.cmbFromRMS.Location = New System.Drawing.Point(60, 21)
        Me.cmbFromRMS.Name = "cmbFromRMS"
        Me.cmbFromRMS.Size = New System.Drawing.Size(88, 21)
        Me.cmbFromRMS.TabIndex = 1
        '
        'cmbToRMS
        '
        Me.cmbToRMS.FormattingEnabled = True
        Me.cmbToRMS.Location = New System.Drawing.Point(187, 21)
        Me.cmbToRMS.Name = "cmbToRMS"
        Me.cmbToRMS.Size = New System.Drawing.Size(88, 21)
        Me.cmbToRMS.TabIndex = 2
        '
        'SimulateRoute
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(676, 445)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnSimulateRoute)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SimulateRoute"
        Me.Text = "Simulated Route"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
