Partial Public Class Map

    ''' <summary>
    ''' Writes what Map_Load reads back (window geometry and the propagation panel), stops the
    ''' form's timers and removes the handlers added in Load/Shown, so the next default instance
    ''' opens cleanly.
    ''' </summary>
    Private Sub Map_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Form1.SavePosition(Me, Application.ProductName)
        INI_WriteValueToFile("Map", "PropMode", If(rbPropModeCW.Checked, "CW", If(rbPropModeDigi.Checked, "DIGI", "PHONE")), Form1.inifile)
        INI_WriteValueToFile("Map", "PropBand", cbPropBand.Text, Form1.inifile)
        INI_WriteValueToFile("Map", "PropMinutesBack", CInt(numPropMinutesBack.Value).ToString(), Form1.inifile)
        INI_WriteValueToFile("Map", "PropWidth", CInt(numPropWidth.Value).ToString(), Form1.inifile)
        INI_WriteValueToFile("Map", "PropFollowRadio", If(cbFollowRadio.Checked, "1", "0"), Form1.inifile)
        INI_WriteValueToFile("Map", "PropPhoneAlpha", CInt(numAlphaPhone.Value).ToString(), Form1.inifile)
        INI_WriteValueToFile("Map", "PropCWAlpha", CInt(numAlphaCW.Value).ToString(), Form1.inifile)
        INI_WriteValueToFile("Map", "PropDigiAlpha", CInt(numAlphaDigi.Value).ToString(), Form1.inifile)
        clockTimer.Stop()
        propagationTimer.Stop()
        If Form1.ISSManager IsNot Nothing Then
            RemoveHandler Form1.ISSManager.ISSDataReceived, AddressOf OnISSDataReceived
            RemoveHandler Form1.ISSManager.ISSPositionUpdated, AddressOf OnISSPositionUpdated
        End If
        RemoveHandler RadioState.BandModeChanged, AddressOf OnBandModeChanged
    End Sub

End Class
