<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FirstRun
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FirstRun))
        Me.explain1 = New System.Windows.Forms.Label()
        Me.installEdge = New System.Windows.Forms.Button()
        Me.installChrome = New System.Windows.Forms.Button()
        Me.installFirefox = New System.Windows.Forms.Button()
        Me.installOpera = New System.Windows.Forms.Button()
        Me.explain2 = New System.Windows.Forms.Label()
        Me.close = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'explain1
        '
        Me.explain1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.explain1.Location = New System.Drawing.Point(16, 11)
        Me.explain1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.explain1.Name = "explain1"
        Me.explain1.Size = New System.Drawing.Size(617, 66)
        Me.explain1.TabIndex = 0
        Me.explain1.Text = "This version of ZenriDex Blocker requires browser extensions to be installed i" & _
    "n order to work properly."
        Me.explain1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'installEdge
        '
        Me.installEdge.Enabled = False
        Me.installEdge.Location = New System.Drawing.Point(193, 85)
        Me.installEdge.Margin = New System.Windows.Forms.Padding(4)
        Me.installEdge.Name = "installEdge"
        Me.installEdge.Size = New System.Drawing.Size(251, 34)
        Me.installEdge.TabIndex = 1
        Me.installEdge.Text = "Install Microsoft Edge Extension"
        Me.installEdge.UseVisualStyleBackColor = True
        Me.installEdge.Visible = False
        '
        'installChrome
        '
        Me.installChrome.BackColor = System.Drawing.SystemColors.Control
        Me.installChrome.Location = New System.Drawing.Point(193, 85)
        Me.installChrome.Margin = New System.Windows.Forms.Padding(4)
        Me.installChrome.Name = "installChrome"
        Me.installChrome.Size = New System.Drawing.Size(251, 34)
        Me.installChrome.TabIndex = 2
        Me.installChrome.Text = "Install Chrome extension"
        Me.installChrome.UseVisualStyleBackColor = True
        '
        'installFirefox
        '
        Me.installFirefox.BackColor = System.Drawing.SystemColors.Control
        Me.installFirefox.Location = New System.Drawing.Point(193, 127)
        Me.installFirefox.Margin = New System.Windows.Forms.Padding(4)
        Me.installFirefox.Name = "installFirefox"
        Me.installFirefox.Size = New System.Drawing.Size(251, 34)
        Me.installFirefox.TabIndex = 3
        Me.installFirefox.Text = "Install Firefox extension"
        Me.installFirefox.UseVisualStyleBackColor = True
        '
        'installOpera
        '
        Me.installOpera.BackColor = System.Drawing.SystemColors.Control
        Me.installOpera.Location = New System.Drawing.Point(193, 169)
        Me.installOpera.Margin = New System.Windows.Forms.Padding(4)
        Me.installOpera.Name = "installOpera"
        Me.installOpera.Size = New System.Drawing.Size(251, 34)
        Me.installOpera.TabIndex = 4
        Me.installOpera.Text = "Install Opera extension"
        Me.installOpera.UseVisualStyleBackColor = True
        '
        'explain2
        '
        Me.explain2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.explain2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.explain2.Location = New System.Drawing.Point(13, 11)
        Me.explain2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.explain2.Name = "explain2"
        Me.explain2.Size = New System.Drawing.Size(615, 66)
        Me.explain2.TabIndex = 5
        Me.explain2.Text = "Thanks for taking the time to setup ZenriDex Blocker!"
        Me.explain2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.explain2.Visible = False
        '
        'close
        '
        Me.close.BackColor = System.Drawing.SystemColors.Control
        Me.close.Enabled = False
        Me.close.Location = New System.Drawing.Point(193, 211)
        Me.close.Margin = New System.Windows.Forms.Padding(4)
        Me.close.Name = "close"
        Me.close.Size = New System.Drawing.Size(251, 34)
        Me.close.TabIndex = 6
        Me.close.Text = "Close"
        Me.close.UseVisualStyleBackColor = True
        '
        'FirstRun
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(641, 277)
        Me.ControlBox = False
        Me.Controls.Add(Me.close)
        Me.Controls.Add(Me.explain2)
        Me.Controls.Add(Me.installOpera)
        Me.Controls.Add(Me.installFirefox)
        Me.Controls.Add(Me.installChrome)
        Me.Controls.Add(Me.installEdge)
        Me.Controls.Add(Me.explain1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FirstRun"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Browser Extension Installer"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents explain1 As System.Windows.Forms.Label
    Friend WithEvents installEdge As System.Windows.Forms.Button
    Friend WithEvents installChrome As System.Windows.Forms.Button
    Friend WithEvents installFirefox As System.Windows.Forms.Button
    Friend WithEvents installOpera As System.Windows.Forms.Button
    Friend WithEvents explain2 As System.Windows.Forms.Label
    Friend WithEvents close As System.Windows.Forms.Button
End Class
