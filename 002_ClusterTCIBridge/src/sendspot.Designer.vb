<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class sendspot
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(sendspot))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbCallsign = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbFreq = New System.Windows.Forms.TextBox()
        Me.tbComment = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbVFOB = New System.Windows.Forms.RadioButton()
        Me.rbVFOA = New System.Windows.Forms.RadioButton()
        Me.LblTelnetHost = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Callsign"
        '
        'tbCallsign
        '
        Me.tbCallsign.Location = New System.Drawing.Point(72, 8)
        Me.tbCallsign.Name = "tbCallsign"
        Me.tbCallsign.Size = New System.Drawing.Size(88, 20)
        Me.tbCallsign.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 37)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Freq (kHz)"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 63)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Comment"
        '
        'tbFreq
        '
        Me.tbFreq.Location = New System.Drawing.Point(72, 34)
        Me.tbFreq.Name = "tbFreq"
        Me.tbFreq.Size = New System.Drawing.Size(88, 20)
        Me.tbFreq.TabIndex = 4
        '
        'tbComment
        '
        Me.tbComment.Location = New System.Drawing.Point(72, 60)
        Me.tbComment.Name = "tbComment"
        Me.tbComment.Size = New System.Drawing.Size(221, 20)
        Me.tbComment.TabIndex = 5
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.DarkGreen
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.ForeColor = System.Drawing.Color.LightGray
        Me.Button1.Location = New System.Drawing.Point(217, 86)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "send"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbVFOB)
        Me.GroupBox1.Controls.Add(Me.rbVFOA)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox1.ForeColor = System.Drawing.Color.Gainsboro
        Me.GroupBox1.Location = New System.Drawing.Point(166, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(127, 46)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "VFO"
        '
        'rbVFOB
        '
        Me.rbVFOB.AutoSize = True
        Me.rbVFOB.Location = New System.Drawing.Point(65, 19)
        Me.rbVFOB.Name = "rbVFOB"
        Me.rbVFOB.Size = New System.Drawing.Size(56, 17)
        Me.rbVFOB.TabIndex = 1
        Me.rbVFOB.TabStop = True
        Me.rbVFOB.Text = "VFO B"
        Me.rbVFOB.UseVisualStyleBackColor = True
        '
        'rbVFOA
        '
        Me.rbVFOA.AutoSize = True
        Me.rbVFOA.Location = New System.Drawing.Point(8, 19)
        Me.rbVFOA.Name = "rbVFOA"
        Me.rbVFOA.Size = New System.Drawing.Size(56, 17)
        Me.rbVFOA.TabIndex = 0
        Me.rbVFOA.TabStop = True
        Me.rbVFOA.Text = "VFO A"
        Me.rbVFOA.UseVisualStyleBackColor = True
        '
        'LblTelnetHost
        '
        Me.LblTelnetHost.AutoSize = True
        Me.LblTelnetHost.ForeColor = System.Drawing.Color.Gold
        Me.LblTelnetHost.Location = New System.Drawing.Point(16, 91)
        Me.LblTelnetHost.Name = "LblTelnetHost"
        Me.LblTelnetHost.Size = New System.Drawing.Size(39, 13)
        Me.LblTelnetHost.TabIndex = 8
        Me.LblTelnetHost.Text = "Label4"
        '
        'sendspot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(300, 117)
        Me.Controls.Add(Me.LblTelnetHost)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.tbComment)
        Me.Controls.Add(Me.tbFreq)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbCallsign)
        Me.Controls.Add(Me.Label1)
        Me.ForeColor = System.Drawing.Color.Gainsboro
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(316, 156)
        Me.MinimumSize = New System.Drawing.Size(316, 156)
        Me.Name = "sendspot"
        Me.Text = "Send spot"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents tbCallsign As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents tbFreq As TextBox
    Friend WithEvents tbComment As TextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rbVFOB As RadioButton
    Friend WithEvents rbVFOA As RadioButton
    Friend WithEvents LblTelnetHost As Label
End Class
