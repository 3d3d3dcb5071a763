Partial Class settings
    Inherits System.Windows.Forms.Form

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart5()

        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(settings))
        Me.tbGreylineColor.TabIndex = 205
        Me.tbBeamColor.Enabled = False
        Me.tbBeamColor.Location = New System.Drawing.Point(235, 258)
        Me.tbBeamColor.Name = "tbBeamColor"
        Me.tbBeamColor.Size = New System.Drawing.Size(157, 23)
        Me.tbBeamColor.TabIndex = 205
        Me.Label61.AutoSize = True
        Me.Label61.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label61.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label61.Location = New System.Drawing.Point(3, 284)
        Me.Label61.Name = "Label61"
        Me.Label61.Size = New System.Drawing.Size(226, 16)
        Me.Label61.TabIndex = 206
        Me.Label61.Text = "Beam center color ((use color picker)"
        Me.Label60.AutoSize = True
        Me.Label60.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label60.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label60.Location = New System.Drawing.Point(3, 255)
        Me.Label60.Name = "Label60"
        Me.Label60.Size = New System.Drawing.Size(186, 16)
        Me.Label60.TabIndex = 206
        Me.Label60.Text = "Beam color ((use color picker)"
        Me.Label59.AutoSize = True
        Me.Label59.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label59.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label59.Location = New System.Drawing.Point(3, 226)
        Me.Label59.Name = "Label59"
        Me.Label59.Size = New System.Drawing.Size(196, 16)
        Me.Label59.TabIndex = 205
        Me.Label59.Text = "Greyline color (use color picker)"
        Me.numContrast.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numContrast.Location = New System.Drawing.Point(235, 201)
        Me.numContrast.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.numContrast.Name = "numContrast"
        Me.numContrast.Size = New System.Drawing.Size(60, 22)
        Me.numContrast.TabIndex = 203
        Me.numContrast.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label58.AutoSize = True
        Me.Label58.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label58.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label58.Location = New System.Drawing.Point(3, 198)
        Me.Label58.Name = "Label58"
        Me.Label58.Size = New System.Drawing.Size(56, 16)
        Me.Label58.TabIndex = 202
        Me.Label58.Text = "Contrast"
        Me.numBrightness.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numBrightness.Location = New System.Drawing.Point(235, 173)
        Me.numBrightness.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.numBrightness.Name = "numBrightness"
        Me.numBrightness.Size = New System.Drawing.Size(60, 22)
        Me.numBrightness.TabIndex = 201
        Me.numBrightness.Value = New Decimal(New Integer() {100, 0, 0, 0})
        Me.Label57.AutoSize = True
        Me.Label57.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label57.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label57.Location = New System.Drawing.Point(3, 170)
        Me.Label57.Name = "Label57"
        Me.Label57.Size = New System.Drawing.Size(70, 16)
        Me.Label57.TabIndex = 200
        Me.Label57.Text = "Brightness"
        Me.lblLat.AutoSize = True
        Me.lblLat.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblLat.Location = New System.Drawing.Point(235, 78)
        Me.lblLat.Name = "lblLat"
        Me.lblLat.Size = New System.Drawing.Size(16, 17)
        Me.lblLat.TabIndex = 208
        Me.lblLat.Text = "0"
        Me.cbRenderProp.AutoSize = True
        Me.cbRenderProp.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbRenderProp.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbRenderProp.Location = New System.Drawing.Point(3, 316)
        Me.cbRenderProp.Name = "cbRenderProp"
        Me.cbRenderProp.Size = New System.Drawing.Size(141, 20)
        Me.cbRenderProp.TabIndex = 205
        Me.cbRenderProp.Text = "render propagation"
        Me.cbRenderProp.UseVisualStyleBackColor = True
        Me.cbRenderAurora.AutoSize = True
        Me.cbRenderAurora.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbRenderAurora.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbRenderAurora.Location = New System.Drawing.Point(235, 316)
        Me.cbRenderAurora.Name = "cbRenderAurora"
        Me.cbRenderAurora.Size = New System.Drawing.Size(107, 20)
        Me.cbRenderAurora.TabIndex = 210
        Me.cbRenderAurora.Text = "render aurora"
        Me.cbRenderAurora.UseVisualStyleBackColor = True
        Me.numWebPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numWebPort.Location = New System.Drawing.Point(131, 93)
        Me.numWebPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.numWebPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numWebPort.Name = "numWebPort"
        Me.numWebPort.Size = New System.Drawing.Size(100, 22)
        Me.numWebPort.TabIndex = 205
        Me.numWebPort.Value = New Decimal(New Integer() {8123, 0, 0, 0})
        Me.previewTimer.Interval = 200
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(1488, 623)
        Me.Controls.Add(Me.cbLogLevel)
        Me.Controls.Add(Me.lblLogLevel)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.cbDebugConsole)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnapply)
        Me.Controls.Add(Me.cbDebug)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(1504, 662)
        Me.MinimumSize = New System.Drawing.Size(1504, 662)
        Me.Name = "settings"
        Me.Text = "settings"
        CType(Me.DataGridViewFreqColor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewIgnoreSpots, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewTelnet, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewCallsignColor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GbColorFilters.ResumeLayout(False)
        Me.GbColorFilters.PerformLayout()
        CType(Me.nupTelnetOutputPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.GbPstRot.ResumeLayout(False)
        Me.GbPstRot.PerformLayout()
        CType(Me.numPSTPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupWebZoom, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numBeamWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GbContSpotter.ResumeLayout(False)
        Me.GbContDX.ResumeLayout(False)
        Me.gbModes.ResumeLayout(False)
        Me.GbBands.ResumeLayout(False)
        Me.GbByFreq.ResumeLayout(False)
        Me.GbBandMode.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.numUDPPassThruPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numUDPRXPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbWorkedColors.ResumeLayout(False)
        Me.gbWorkedColors.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabGeneral.PerformLayout()
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        CType(Me.numTickerSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        CType(Me.nupWebLat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nupWebLon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        CType(Me.numSpotsMaxAge, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.tabTCI.ResumeLayout(False)
        Me.tabTCI.PerformLayout()
        Me.gbHamlib.ResumeLayout(False)
        Me.gbHamlib.PerformLayout()
        Me.gbTCISettings.ResumeLayout(False)
        Me.gbTCISettings.PerformLayout()
        CType(Me.numTCIPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabTelnetServers.ResumeLayout(False)
        Me.GroupBox15.ResumeLayout(False)
        Me.GroupBox15.PerformLayout()
        CType(Me.numSkimmerFreq, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numSkimmerTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabSpotFilter.ResumeLayout(False)
        Me.tabSpotColors.ResumeLayout(False)
        Me.tabMap.ResumeLayout(False)
        Me.tabMap.PerformLayout()
        Me.GroupBox14.ResumeLayout(False)
        CType(Me.DataGridViewMapStyles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.numMaxSpots, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbMapPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabSWL.ResumeLayout(False)
        Me.GroupBox13.ResumeLayout(False)
        Me.GroupBox13.PerformLayout()
        Me.tabADIF.ResumeLayout(False)
        Me.gbN1MMSettings.ResumeLayout(False)
        Me.gbN1MMSettings.PerformLayout()
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.gbDXLabSettings.ResumeLayout(False)
        Me.gbDXLabSettings.PerformLayout()
        Me.TableLayoutPanel12.ResumeLayout(False)
        Me.TableLayoutPanel12.PerformLayout()
        Me.gbQLogSettings.ResumeLayout(False)
        Me.gbQLogSettings.PerformLayout()
        Me.TableLayoutPanel11.ResumeLayout(False)
        Me.TableLayoutPanel11.PerformLayout()
        Me.gbTwiggerSettings.ResumeLayout(False)
        Me.gbTwiggerSettings.PerformLayout()
        Me.TableLayoutPanel10.ResumeLayout(False)
        Me.TableLayoutPanel10.PerformLayout()
        Me.gbDXLogSettings.ResumeLayout(False)
        Me.gbDXLogSettings.PerformLayout()
        Me.TableLayoutPanel9.ResumeLayout(False)
        Me.TableLayoutPanel9.PerformLayout()
        Me.gbRUMLogNGSettings.ResumeLayout(False)
        Me.gbRUMLogNGSettings.PerformLayout()
        Me.TableLayoutPanel8.ResumeLayout(False)
        Me.TableLayoutPanel8.PerformLayout()
        Me.gbAlarmSettings.ResumeLayout(False)
        Me.gbAlarmSettings.PerformLayout()
        Me.pnlAlarmSettings.ResumeLayout(False)
        Me.pnlAlarmSettings.PerformLayout()
        Me.pnlCustomSoundFile.ResumeLayout(False)
        Me.pnlCustomSoundFile.PerformLayout()
        Me.TableLayoutPanel7.ResumeLayout(False)
        Me.TableLayoutPanel7.PerformLayout()
        Me.pnlNotifySettings.ResumeLayout(False)
        Me.pnlNotifySettings.PerformLayout()
        CType(Me.numNotifyAutoclose, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSwisslogSettings.ResumeLayout(False)
        Me.gbSwisslogSettings.PerformLayout()
        Me.TableLayoutPanel6.ResumeLayout(False)
        Me.TableLayoutPanel6.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.gbLogAutoLoad.ResumeLayout(False)
        Me.gbLogAutoLoad.PerformLayout()
        CType(Me.numLogReloadMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbLogHXSettings.ResumeLayout(False)
        Me.gbLogHXSettings.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.gbLog4OMSettings.ResumeLayout(False)
        Me.gbLog4OMSettings.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.gbAdifSettings.ResumeLayout(False)
        Me.gbAdifSettings.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.tabPST.ResumeLayout(False)
        Me.tabTelnetOutput.ResumeLayout(False)
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox12.PerformLayout()
        Me.tabUDOutput.ResumeLayout(False)
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox11.PerformLayout()
        CType(Me.numUDPPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabWebserver.ResumeLayout(False)
        Me.GroupBox16.ResumeLayout(False)
        Me.GroupBox16.PerformLayout()
        CType(Me.numMapSpotRectHeightScale, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numMapSpotRectWidthScale, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numMapSpotFontScale, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.numARGBAlpha, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel5.ResumeLayout(False)
        Me.TableLayoutPanel5.PerformLayout()
        Me.FlowLayoutPanelGreyline.ResumeLayout(False)
        Me.FlowLayoutPanelGreyline.PerformLayout()
        CType(Me.numContrast, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numBrightness, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numWebPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
