<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TickerForm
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
        Me.pnlTitleBar = New System.Windows.Forms.Panel()
        Me.pbOnTop = New System.Windows.Forms.PictureBox()
        Me.pbClose = New System.Windows.Forms.PictureBox()
        Me.pbScrollToggle = New System.Windows.Forms.PictureBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlTickerCanvas = New Cluster_TCI_Bridge.DoubleBufferedPanel()
        Me.pnlResizeGrip = New System.Windows.Forms.Panel()
        Me.pnlTitleBar.SuspendLayout()
        CType(Me.pbOnTop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbScrollToggle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlTitleBar
        '
        Me.pnlTitleBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.pnlTitleBar.Controls.Add(Me.pbOnTop)
        Me.pnlTitleBar.Controls.Add(Me.pbClose)
        Me.pnlTitleBar.Controls.Add(Me.pbScrollToggle)
        Me.pnlTitleBar.Controls.Add(Me.lblTitle)
        Me.pnlTitleBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTitleBar.Location = New System.Drawing.Point(0, 0)
        Me.pnlTitleBar.Name = "pnlTitleBar"
        Me.pnlTitleBar.Size = New System.Drawing.Size(1084, 24)
        Me.pnlTitleBar.TabIndex = 0
        '
        'pbOnTop
        '
        Me.pbOnTop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbOnTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.pbOnTop.Image = My.Resources.ontop_ticker
        Me.pbOnTop.Location = New System.Drawing.Point(1009, 1)
        Me.pbOnTop.Name = "pbOnTop"
        Me.pbOnTop.Size = New System.Drawing.Size(20, 20)
        Me.pbOnTop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbOnTop.TabIndex = 3
        Me.pbOnTop.TabStop = False
        '
        'pbClose
        '
        Me.pbClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.pbClose.Image = My.Resources.close_ticker
        Me.pbClose.Location = New System.Drawing.Point(1060, 1)
        Me.pbClose.Name = "pbClose"
        Me.pbClose.Size = New System.Drawing.Size(20, 20)
        Me.pbClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbClose.TabIndex = 2
        Me.pbClose.TabStop = False
        '
        'pbScrollToggle
        '
        Me.pbScrollToggle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbScrollToggle.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.pbScrollToggle.Image = My.Resources.pause_ticker
        Me.pbScrollToggle.Location = New System.Drawing.Point(1035, 1)
        Me.pbScrollToggle.Name = "pbScrollToggle"
        Me.pbScrollToggle.Size = New System.Drawing.Size(20, 20)
        Me.pbScrollToggle.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbScrollToggle.TabIndex = 1
        Me.pbScrollToggle.TabStop = False
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblTitle.Location = New System.Drawing.Point(4, 4)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(86, 16)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Spot Ticker"
        '
        'pnlTickerCanvas
        '
        Me.pnlTickerCanvas.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.pnlTickerCanvas.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlTickerCanvas.Location = New System.Drawing.Point(0, 24)
        Me.pnlTickerCanvas.Name = "pnlTickerCanvas"
        Me.pnlTickerCanvas.Size = New System.Drawing.Size(1048, 72)
        Me.pnlTickerCanvas.TabIndex = 1
        '
        'pnlResizeGrip
        '
        Me.pnlResizeGrip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlResizeGrip.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.pnlResizeGrip.Location = New System.Drawing.Point(1064, 78)
        Me.pnlResizeGrip.Name = "pnlResizeGrip"
        Me.pnlResizeGrip.Size = New System.Drawing.Size(16, 16)
        Me.pnlResizeGrip.TabIndex = 2
        '
        'TickerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1084, 96)
        Me.Controls.Add(Me.pnlResizeGrip)
        Me.Controls.Add(Me.pnlTickerCanvas)
        Me.Controls.Add(Me.pnlTitleBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MinimumSize = New System.Drawing.Size(360, 38)
        Me.Name = "TickerForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "TickerForm"
        Me.pnlTitleBar.ResumeLayout(False)
        Me.pnlTitleBar.PerformLayout()
        CType(Me.pbOnTop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbScrollToggle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlTitleBar As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents pbScrollToggle As PictureBox
    Friend WithEvents pbClose As PictureBox
    Friend WithEvents pbOnTop As PictureBox
    Friend WithEvents pnlTickerCanvas As DoubleBufferedPanel
    Friend WithEvents pnlResizeGrip As Panel
End Class
