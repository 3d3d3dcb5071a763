<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormNotify
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormNotify))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.lstContent = New System.Windows.Forms.ListBox()
        Me.lblCloseInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.LightSkyBlue
        Me.Label1.Location = New System.Drawing.Point(3, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(265, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Cluster-TCI-Bridge - Notification"
        '
        'lblClose
        '
        Me.lblClose.AutoSize = True
        Me.lblClose.BackColor = System.Drawing.Color.Transparent
        Me.lblClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClose.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblClose.Location = New System.Drawing.Point(377, 5)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(20, 20)
        Me.lblClose.TabIndex = 2
        Me.lblClose.Text = "X"
        Me.lblClose.Visible = False
        '
        'lstContent
        '
        Me.lstContent.BackColor = System.Drawing.Color.MidnightBlue
        Me.lstContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstContent.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstContent.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lstContent.FormattingEnabled = True
        Me.lstContent.ItemHeight = 15
        Me.lstContent.Location = New System.Drawing.Point(4, 40)
        Me.lstContent.Name = "lstContent"
        Me.lstContent.Size = New System.Drawing.Size(391, 167)
        Me.lstContent.TabIndex = 3
        '
        'lblCloseInfo
        '
        Me.lblCloseInfo.AutoSize = True
        Me.lblCloseInfo.ForeColor = System.Drawing.Color.Aquamarine
        Me.lblCloseInfo.Location = New System.Drawing.Point(325, 8)
        Me.lblCloseInfo.Name = "lblCloseInfo"
        Me.lblCloseInfo.Size = New System.Drawing.Size(51, 13)
        Me.lblCloseInfo.TabIndex = 4
        Me.lblCloseInfo.Text = "closing in"
        Me.lblCloseInfo.Visible = False
        '
        'FormNotify
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(400, 211)
        Me.Controls.Add(Me.lblCloseInfo)
        Me.Controls.Add(Me.lstContent)
        Me.Controls.Add(Me.lblClose)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormNotify"
        Me.Text = "FormNotify"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents lblClose As Label
    Friend WithEvents lstContent As ListBox
    Friend WithEvents lblCloseInfo As Label
End Class
