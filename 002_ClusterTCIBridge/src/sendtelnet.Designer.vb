<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class sendtelnet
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(sendtelnet))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rtTelnetSendCmd = New System.Windows.Forms.RichTextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cbSend = New System.Windows.Forms.ComboBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblScrollStateRT = New System.Windows.Forms.Label()
        Me.LblTelnetHost = New System.Windows.Forms.Label()
        Me.cbCloseWindow = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Command"
        '
        'rtTelnetSendCmd
        '
        Me.rtTelnetSendCmd.BackColor = System.Drawing.Color.DarkSlateGray
        Me.rtTelnetSendCmd.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtTelnetSendCmd.ForeColor = System.Drawing.Color.PaleGoldenrod
        Me.rtTelnetSendCmd.Location = New System.Drawing.Point(15, 83)
        Me.rtTelnetSendCmd.Name = "rtTelnetSendCmd"
        Me.rtTelnetSendCmd.ReadOnly = True
        Me.rtTelnetSendCmd.Size = New System.Drawing.Size(665, 330)
        Me.rtTelnetSendCmd.TabIndex = 3
        Me.rtTelnetSendCmd.Text = ""
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.BackColor = System.Drawing.Color.DimGray
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label10.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label10.Location = New System.Drawing.Point(650, 83)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(30, 13)
        Me.Label10.TabIndex = 134
        Me.Label10.Text = "clear"
        '
        'cbSend
        '
        Me.cbSend.Font = New System.Drawing.Font("Consolas", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbSend.FormattingEnabled = True
        Me.cbSend.Items.AddRange(New Object() {"SH/DX/30", "SH/DX/100", "SH/FILTER", "SH/MYDX", "SET/ANN", "SET/NOANN", "SET/BEACON", "SET/NOBEACON", "SET/BOB", "SET/NOBOB", "SET/DX", "SET/NODX", "SET/DXCQ", "SET/NODXCQ", "SET/DXITU", "SET/NODXITU", "SET/NOITU", "SET/DXS", "SET/NODXS", "SET/USSSTATE", "SET/NOUSSTATE", "SH/CONF", "SH/FDX"})
        Me.cbSend.Location = New System.Drawing.Point(89, 15)
        Me.cbSend.Name = "cbSend"
        Me.cbSend.Size = New System.Drawing.Size(230, 26)
        Me.cbSend.TabIndex = 135
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.Silver
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(322, 15)
        Me.Button1.Margin = New System.Windows.Forms.Padding(0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 26)
        Me.Button1.TabIndex = 136
        Me.Button1.Text = "send"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'lblScrollStateRT
        '
        Me.lblScrollStateRT.AutoSize = True
        Me.lblScrollStateRT.BackColor = System.Drawing.Color.DarkGreen
        Me.lblScrollStateRT.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScrollStateRT.ForeColor = System.Drawing.Color.Silver
        Me.lblScrollStateRT.Location = New System.Drawing.Point(15, 413)
        Me.lblScrollStateRT.Name = "lblScrollStateRT"
        Me.lblScrollStateRT.Size = New System.Drawing.Size(115, 13)
        Me.lblScrollStateRT.TabIndex = 137
        Me.lblScrollStateRT.Text = "auto scroll enabled"
        '
        'LblTelnetHost
        '
        Me.LblTelnetHost.AutoSize = True
        Me.LblTelnetHost.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTelnetHost.ForeColor = System.Drawing.Color.Gold
        Me.LblTelnetHost.Location = New System.Drawing.Point(448, 20)
        Me.LblTelnetHost.Name = "LblTelnetHost"
        Me.LblTelnetHost.Size = New System.Drawing.Size(51, 17)
        Me.LblTelnetHost.TabIndex = 138
        Me.LblTelnetHost.Text = "Label2"
        '
        'cbCloseWindow
        '
        Me.cbCloseWindow.AutoSize = True
        Me.cbCloseWindow.Checked = True
        Me.cbCloseWindow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbCloseWindow.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbCloseWindow.Location = New System.Drawing.Point(322, 47)
        Me.cbCloseWindow.Name = "cbCloseWindow"
        Me.cbCloseWindow.Size = New System.Drawing.Size(140, 17)
        Me.cbCloseWindow.TabIndex = 139
        Me.cbCloseWindow.Text = "close window after send"
        Me.cbCloseWindow.UseVisualStyleBackColor = True
        '
        'sendtelnet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(689, 434)
        Me.Controls.Add(Me.cbCloseWindow)
        Me.Controls.Add(Me.LblTelnetHost)
        Me.Controls.Add(Me.lblScrollStateRT)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cbSend)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.rtTelnetSendCmd)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(705, 473)
        Me.MinimumSize = New System.Drawing.Size(705, 473)
        Me.Name = "sendtelnet"
        Me.Text = "Send telnet command"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents rtTelnetSendCmd As RichTextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents cbSend As ComboBox
    Friend WithEvents Button1 As Button
    Friend WithEvents lblScrollStateRT As Label
    Friend WithEvents LblTelnetHost As Label
    Friend WithEvents cbCloseWindow As CheckBox
End Class
