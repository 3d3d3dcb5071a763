' Handles the map form's menu toggles, loads overlay images, and drives the propagation panel.
' Each toggle reads its flag from the INI file, writes the opposite value, sets the matching Show
' flag and invalidates so the paint code redraws. Propagation controls write into
' PropagationGlobals.CurrentSettings and start a rebuild through UpdatePropagationCacheAsync.
' Numeric controls are debounced by two lazily created Timers that hold pending values until a
' quiet tick. MapFormIsLoading keeps most handlers inert until Map_Shown clears it, and
' isUpdatingBand and isUpdatingMode stop PropBandModeChanged from re-entering itself when it
' writes to its own controls.
Imports System.IO
Imports System.Collections.Concurrent

Partial Public Class Map
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The current state comes from the INI file rather than from ShowBeam. Any stored value other
    ''' than "1", including a missing key that reads as the empty default, counts as off, so the
    ''' first click turns the beam on.
    ''' </summary>
    Private Sub TSMenuBeam_Click(sender As Object, e As EventArgs) Handles TSMenuBeam.Click
        'save ini file entry
        If helper.INI_ReadValueFromFile("Map", "Beam", "", Form1.inifile) = "1" Then
            helper.INI_WriteValueToFile("Map", "Beam", "0", Form1.inifile)
            ShowBeam = False
            Me.Invalidate()
        Else
            helper.INI_WriteValueToFile("Map", "Beam", "1", Form1.inifile)
            ShowBeam = True
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Same toggle pattern as the beam, stored under the CQzones key and driving ShowCQ.
    ''' </summary>
    Private Sub TSMenuCQ_Click(sender As Object, e As EventArgs) Handles TSMenuCQ.Click
        'save ini file entry
        If helper.INI_ReadValueFromFile("Map", "CQzones", "", Form1.inifile) = "1" Then
            helper.INI_WriteValueToFile("Map", "CQzones", "0", Form1.inifile)
            ShowCQ = False
            Me.Invalidate()
        Else
            helper.INI_WriteValueToFile("Map", "CQzones", "1", Form1.inifile)
            ShowCQ = True
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Same toggle pattern, stored under the ITUzones key and driving ShowITU.
    ''' </summary>
    Private Sub TSMenuITU_Click(sender As Object, e As EventArgs) Handles TSMenuITU.Click
        'save ini file entry
        If helper.INI_ReadValueFromFile("Map", "ITUzones", "", Form1.inifile) = "1" Then
            helper.INI_WriteValueToFile("Map", "ITUzones", "0", Form1.inifile)
            ShowITU = False
            Me.Invalidate()
        Else
            helper.INI_WriteValueToFile("Map", "ITUzones", "1", Form1.inifile)
            ShowITU = True
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Turning the aurora off also releases its bitmap. Turning it on calls
    ''' EnsureAuroraOverlayLoaded before the redraw so the paint pass can find the overlay.
    ''' </summary>
    Private Sub TSMenuAurora_Click(sender As Object, e As EventArgs) Handles TSMenuAurora.Click
        If helper.INI_ReadValueFromFile("Map", "Aurora", "", Form1.inifile) = "1" Then
            helper.INI_WriteValueToFile("Map", "Aurora", "0", Form1.inifile)
            ShowAurora = False
            ' The dispose and the reset to Nothing happen inside auroraOverlayLock, so other code
            ' holding the same lock never sees a disposed bitmap that is still assigned.
            SyncLock auroraOverlayLock
                If auroraOverlayBitmap IsNot Nothing Then
                    auroraOverlayBitmap.Dispose()
                    auroraOverlayBitmap = Nothing
                End If
            End SyncLock
            Me.Invalidate()
        Else
            helper.INI_WriteValueToFile("Map", "Aurora", "1", Form1.inifile)
            ShowAurora = True
            EnsureAuroraOverlayLoaded()
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Besides the form, MenuStrip1 is invalidated too, so the menu repaints after the flag
    ''' changes.
    ''' </summary>
    Private Sub TSMenuTimezones_Click(sender As Object, e As EventArgs) Handles TSMenuTimezones.Click
        If helper.INI_ReadValueFromFile("Map", "Timezones", "", Form1.inifile) = "1" Then
            helper.INI_WriteValueToFile("Map", "Timezones", "0", Form1.inifile)
            ShowTimezones = False
            MenuStrip1.Invalidate()
            Me.Invalidate()
        Else
            ' Enabling loads both static overlays if they are not loaded yet. Disabling keeps the
            ' loaded image, so a later re-enable reuses it.
            helper.INI_WriteValueToFile("Map", "Timezones", "1", Form1.inifile)
            ShowTimezones = True
            LoadStaticOverlayImages()
            MenuStrip1.Invalidate()
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as timezones, with the Cities key and ShowCities.
    ''' </summary>
    Private Sub TSMenuCities_Click(sender As Object, e As EventArgs) Handles TSMenuCities.Click
        If helper.INI_ReadValueFromFile("Map", "Cities", "", Form1.inifile) = "1" Then
            helper.INI_WriteValueToFile("Map", "Cities", "0", Form1.inifile)
            ShowCities = False
            MenuStrip1.Invalidate()
            Me.Invalidate()
        Else
            helper.INI_WriteValueToFile("Map", "Cities", "1", Form1.inifile)
            ShowCities = True
            LoadStaticOverlayImages()
            MenuStrip1.Invalidate()
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Each image is loaded only while its field is Nothing. If an image is not found it stays
    ''' Nothing, and the next toggle tries again.
    ''' </summary>
    Private Sub LoadStaticOverlayImages()
        If timezonesOverlayImage Is Nothing Then timezonesOverlayImage = LoadOverlayImageIfExists("timezones_overlay.png")
        If citiesOverlayImage Is Nothing Then citiesOverlayImage = LoadOverlayImageIfExists("cities_overlay.png")
    End Sub
    ''' <summary>
    ''' Returns the first match from an ordered search: five file locations, then two embedded
    ''' resource names, then Nothing. For example, if Resources\timezones_overlay.png exists beside
    ''' the executable, the disk copy is returned and the embedded resource is never read.
    ''' </summary>
    Private Function LoadOverlayImageIfExists(fileName As String) As System.Drawing.Image
        Dim candidatePaths As String() = {
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", fileName),
            IO.Path.Combine(Application.StartupPath, "Resources", fileName),
            IO.Path.Combine(Application.StartupPath, fileName),
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Maps", fileName),
            IO.Path.Combine(Application.StartupPath, "Maps", fileName)
        }
        For Each path In candidatePaths
            If IO.File.Exists(path) Then
                ' Image.FromFile keeps the file locked for as long as the returned image exists.
                Return System.Drawing.Image.FromFile(path)
            End If
        Next
        ' Tries the resource at the assembly root first, then under a Resources folder, each with
        ' the Cluster_TCI_Bridge prefix.
        Dim resourceNames As String() = {"Cluster_TCI_Bridge." & fileName, "Cluster_TCI_Bridge.Resources." & fileName}
        Dim execAssembly = GetType(Map).Assembly
        For Each resourceName In resourceNames
            Using stream = execAssembly.GetManifestResourceStream(resourceName)
                If stream IsNot Nothing Then
                    ' Image.FromStream needs its stream kept open for the image's lifetime. The
                    ' stream is copied to memory and the image is cloned, so the returned image
                    ' stays valid after the Using blocks dispose both streams and the original.
                    Using memStream As New IO.MemoryStream()
                        stream.CopyTo(memStream)
                        memStream.Position = 0L
                        Using img = System.Drawing.Image.FromStream(memStream)
                            Return CType(img.Clone(), System.Drawing.Image)
                        End Using
                    End Using
                End If
            End Using
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the propagation handlers, this runs even while the form is loading. The azimuth is
    ''' stored on Form1, and the redraw reads it from there.
    ''' </summary>
    Private Sub numAzimuth_ValueChanged(sender As Object, e As EventArgs) Handles numAzimuth.ValueChanged
        Form1.beamAzimuth = numAzimuth.Value
        Me.Invalidate()  'trigger redraw
    End Sub
    ''' <summary>
    ''' Does nothing if Form1 has no settings form. Otherwise it brings that form to the front and
    ''' opens its map tab.
    ''' </summary>
    Private Sub TSMenuSetup_Click(sender As Object, e As EventArgs) Handles TSMenuSetup.Click
        If Form1.settingsForm IsNot Nothing Then
            Form1.settingsForm.TopMost = True
            Form1.settingsForm.Show()
            Form1.settingsForm.TabControl1.SelectedTab = Form1.settingsForm.tabMap
        End If
    End Sub
    ''' <summary>
    ''' isUpdatingBand is set while PropBandModeChanged writes cbPropBand.Text itself, so that write
    ''' does not call it a second time.
    ''' </summary>
    Private Sub cbPropBand_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbPropBand.SelectedIndexChanged
        If Not MapFormIsLoading AndAlso Not isUpdatingBand Then
            PropBandModeChanged()
        End If
    End Sub
    ''' <summary>
    ''' Created on the first change by EnsureMinutesBackTimer. pendingMinutesBack holds the latest
    ''' spinner value until the timer fires.
    ''' </summary>
    Dim updateMinutesBackTimer As Timer
    Dim pendingMinutesBack As Integer
    Private Sub EnsureMinutesBackTimer()
        If updateMinutesBackTimer Is Nothing Then
            updateMinutesBackTimer = New Timer()
            updateMinutesBackTimer.Interval = 300 ' 300ms
            AddHandler updateMinutesBackTimer.Tick, AddressOf ApplyBufferedMinutesBack
        End If
    End Sub
    ''' <summary>
    ''' Each change restarts the 300 ms countdown, so only a pause of 300 ms applies the value.
    ''' Stepping from 10 to 15 with each step under 300 ms apart gives one update, with 15.
    ''' </summary>
    Private Sub numPropMinutesBack_ValueChanged(sender As Object, e As EventArgs) Handles numPropMinutesBack.ValueChanged
        If MapFormIsLoading Then Exit Sub
        EnsureMinutesBackTimer()
        ' Update pending values immediately
        pendingMinutesBack = numPropMinutesBack.Value
        ' Restart the timer to buffer the actual propagation update
        updateMinutesBackTimer.Stop()
        updateMinutesBackTimer.Start()
    End Sub
    ''' <summary>
    ''' Stopping the timer first makes each restart fire once. The loading check repeats here
    ''' because a tick can still arrive after a change was queued.
    ''' </summary>
    Private Sub ApplyBufferedMinutesBack(sender As Object, e As EventArgs)
        updateMinutesBackTimer.Stop()
        If Not MapFormIsLoading Then
            ' PropBandModeChanged also copies numPropMinutesBack.Value into the same setting, so
            ' both paths store the same number.
            PropagationGlobals.CurrentSettings.PropMinutesBack = pendingMinutesBack
            PropBandModeChanged()
        End If
    End Sub
    Private Sub rbPropModePhone_CheckedChanged(sender As Object, e As EventArgs) Handles rbPropModePhone.CheckedChanged
        If Not MapFormIsLoading AndAlso Not isUpdatingMode Then
            PropBandModeChanged()
        End If
    End Sub
    ''' <summary>
    ''' Builds the mode string from the radio buttons, falling back to PHONE when none is checked.
    ''' In follow-radio mode the band and mode from RadioState replace the UI choices. The result is
    ''' stored in the shared settings and a cache rebuild starts. The logged time covers only what
    ''' runs before UpdatePropagationCacheAsync returns here.
    ''' </summary>
    Private Sub PropBandModeChanged()
        If MapFormIsLoading Then
            Exit Sub
        End If

        Dim stopwatch As New Stopwatch()
        stopwatch.Start()
        Dim PropMode As String
        If rbPropModePhone.Checked Then
            PropMode = "PHONE"
        ElseIf rbPropModeCW.Checked Then
            PropMode = "CW"
        ElseIf rbPropModeDigi.Checked Then
            PropMode = "DIGI"
        Else
            ' fallback default
            PropMode = "PHONE"
        End If

        If Not MapFormIsLoading Then PropagationGlobals.CurrentSettings.PropMinutesBack = numPropMinutesBack.Value
        Dim selectedBand As String = cbPropBand.Text

        ' If RadioState reports a mode group other than PHONE, CW or DIGI, no radio button
        ' changes, but that string is still stored as SelectedMode.
        If cbFollowRadio.Checked Then
            selectedBand = RadioState.CurrentBand
            PropMode = RadioState.CurrentModeGroup

            ' --- Avoid recursion ---
            isUpdatingBand = True
            cbPropBand.Text = selectedBand
            isUpdatingBand = False

            isUpdatingMode = True
            Select Case PropMode
                Case "PHONE" : rbPropModePhone.Checked = True
                Case "CW" : rbPropModeCW.Checked = True
                Case "DIGI" : rbPropModeDigi.Checked = True
            End Select
            isUpdatingMode = False
        End If

        ' Settings are written before the rebuild starts, so the rebuild and later redraws see the
        ' same band and mode.
        PropagationGlobals.CurrentSettings.SelectedBand = selectedBand
        PropagationGlobals.CurrentSettings.SelectedMode = PropMode
        UpdatePropagationCacheAsync(PropagationGlobals.CurrentSettings.PropMinutesBack, PropagationGlobals.CurrentSettings.SelectedBand, PropagationGlobals.CurrentSettings.SelectedMode, PropagationGlobals.CurrentSettings.Width, False)
        stopwatch.Stop()
        Logger.WriteDebug($"Map - PropBandModeChanged() Took {stopwatch.ElapsedMilliseconds}ms", LogLevel.DebugLevel)
    End Sub
    Private Sub rbPropModeCW_CheckedChanged(sender As Object, e As EventArgs) Handles rbPropModeCW.CheckedChanged
        If Not MapFormIsLoading AndAlso Not isUpdatingMode Then
            PropBandModeChanged()
        End If
    End Sub
    Private Sub rbPropModeDigi_CheckedChanged(sender As Object, e As EventArgs) Handles rbPropModeDigi.CheckedChanged
        If Not MapFormIsLoading AndAlso Not isUpdatingMode Then
            PropBandModeChanged()
        End If
    End Sub
    ''' <summary>
    ''' This toggle decides on PropEnabled in the shared settings, not on the INI value. Enabling
    ''' also resets the zoom, highlights the menu item and shows the propagation panel. Disabling
    ''' restores the theme color and hides the panel.
    ''' </summary>
    Private Sub TSMenuProp_Click(sender As Object, e As EventArgs) Handles TSMenuProp.Click
        If PropagationGlobals.CurrentSettings.PropEnabled Then
            helper.INI_WriteValueToFile("Map", "Propagation", "0", Form1.inifile)
            PropagationGlobals.CurrentSettings.PropEnabled = False
            Me.Invalidate()
            TSMenuProp.BackColor = MenuStripTheme.MenuBackColor
            pnlProp.Visible = False
        Else
            helper.INI_WriteValueToFile("Map", "Propagation", "1", Form1.inifile)
            PropagationGlobals.CurrentSettings.PropEnabled = True
            Me.Invalidate()
            ResetZoom()
            TSMenuProp.BackColor = Color.CadetBlue
            pnlProp.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' If the dialog is cancelled, the current color is still written back to the label, the
    ''' settings and the INI file. The INI file stores the color as its ARGB integer.
    ''' </summary>
    Private Sub lblPhoneColor_Click(sender As Object, e As EventArgs) Handles lblPhoneColor.Click
        Dim PhoneColor As Color = PropagationGlobals.CurrentSettings.PhoneColor
        ' Open color dialog for user to pick a color
        Dim colorDialog As ColorDialog = New ColorDialog()
        colorDialog.Color = PhoneColor
        ' Show the color dialog
        If colorDialog.ShowDialog() = DialogResult.OK Then
            ' Get the selected color from the dialog
            PhoneColor = colorDialog.Color

        End If
        ' Set the selected color to the Label's background color
        lblPhoneColor.BackColor = PhoneColor
        PropagationGlobals.CurrentSettings.PhoneColor = PhoneColor
        helper.INI_WriteValueToFile("Map", "PropPhoneColor", PhoneColor.ToArgb(), Form1.inifile)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Same flow as the phone color, under the PropCWColor key.
    ''' </summary>
    Private Sub lblCWColor_Click(sender As Object, e As EventArgs) Handles lblCWColor.Click
        Dim CWColor As Color = PropagationGlobals.CurrentSettings.CWColor
        ' Open color dialog for user to pick a color
        Dim colorDialog As ColorDialog = New ColorDialog()
        colorDialog.Color = CWColor
        ' Show the color dialog
        If colorDialog.ShowDialog() = DialogResult.OK Then
            ' Get the selected color from the dialog
            CWColor = colorDialog.Color

        End If
        ' Set the selected color to the Label's background color
        lblCWColor.BackColor = CWColor
        PropagationGlobals.CurrentSettings.CWColor = CWColor
        helper.INI_WriteValueToFile("Map", "PropCWColor", CWColor.ToArgb(), Form1.inifile)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Same flow as the phone color, under the PropDigiColor key.
    ''' </summary>
    Private Sub lblDigiColor_Click(sender As Object, e As EventArgs) Handles lblDigiColor.Click
        Dim DigiColor As Color = PropagationGlobals.CurrentSettings.DigiColor
        ' Open color dialog for user to pick a color
        Dim colorDialog As ColorDialog = New ColorDialog()
        colorDialog.Color = DigiColor
        ' Show the color dialog
        If colorDialog.ShowDialog() = DialogResult.OK Then
            ' Get the selected color from the dialog
            DigiColor = colorDialog.Color

        End If
        ' Set the selected color to the Label's background color
        lblDigiColor.BackColor = DigiColor
        PropagationGlobals.CurrentSettings.DigiColor = DigiColor
        helper.INI_WriteValueToFile("Map", "PropDigiColor", DigiColor.ToArgb(), Form1.inifile)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Values waiting for ApplyBufferedValues. They are written to the shared settings only when
    ''' the 200 ms timer fires.
    ''' </summary>
    Dim updatePropTimer As Timer
    Dim pendingPhoneAlpha As Integer
    Dim pendingCWAlpha As Integer
    Dim pendingDigiAlpha As Integer
    Dim pendingPropWidth As Integer

    ''' <summary>
    ''' Copies the applied settings into the pending fields, so a tick sets the fields that were not
    ''' edited to their current values.
    ''' </summary>
    Private Sub SyncPendingPropagationUiValuesFromSettings()
        pendingPhoneAlpha = PropagationGlobals.CurrentSettings.PhoneAlpha
        pendingCWAlpha = PropagationGlobals.CurrentSettings.CWAlpha
        pendingDigiAlpha = PropagationGlobals.CurrentSettings.DigiAlpha
        pendingPropWidth = PropagationGlobals.CurrentSettings.Width
    End Sub
    ''' <summary>
    ''' Created once and reused by all four numeric controls, so edits made within 200 ms of each
    ''' other share one tick.
    ''' </summary>
    Private Sub EnsureUpdateTimer()
        If updatePropTimer Is Nothing Then
            updatePropTimer = New Timer()
            updatePropTimer.Interval = 200 ' 200ms delay
            AddHandler updatePropTimer.Tick, AddressOf ApplyBufferedValues
        End If
    End Sub

    Private Sub numAlphaPhone_ValueChanged(sender As Object, e As EventArgs) Handles numAlphaPhone.ValueChanged
        EnsureUpdateTimer()
        ' When no update is pending, the other pending values are first reset to the applied
        ' settings, so the next tick writes this control's value on top of them.
        If Not updatePropTimer.Enabled Then SyncPendingPropagationUiValuesFromSettings()
        ' While the timer is running the pending values are kept. Changing phone alpha and then CW
        ' alpha within 200 ms applies both on the same tick.
        pendingPhoneAlpha = numAlphaPhone.Value
        updatePropTimer.Stop()
        updatePropTimer.Start()
    End Sub

    ''' <summary>
    ''' Same buffering as the phone alpha.
    ''' </summary>
    Private Sub numAlphaCW_ValueChanged(sender As Object, e As EventArgs) Handles numAlphaCW.ValueChanged
        EnsureUpdateTimer()
        If Not updatePropTimer.Enabled Then SyncPendingPropagationUiValuesFromSettings()
        pendingCWAlpha = numAlphaCW.Value
        updatePropTimer.Stop()
        updatePropTimer.Start()
    End Sub

    ''' <summary>
    ''' Same buffering as the phone alpha.
    ''' </summary>
    Private Sub numAlphaDigi_ValueChanged(sender As Object, e As EventArgs) Handles numAlphaDigi.ValueChanged
        EnsureUpdateTimer()
        If Not updatePropTimer.Enabled Then SyncPendingPropagationUiValuesFromSettings()
        pendingDigiAlpha = numAlphaDigi.Value
        updatePropTimer.Stop()
        updatePropTimer.Start()
    End Sub

    ''' <summary>
    ''' Same buffering, but a width change also triggers a cache rebuild when applied.
    ''' </summary>
    Private Sub numPropWidth_ValueChanged(sender As Object, e As EventArgs) Handles numPropWidth.ValueChanged
        EnsureUpdateTimer()
        If Not updatePropTimer.Enabled Then SyncPendingPropagationUiValuesFromSettings()
        pendingPropWidth = numPropWidth.Value
        updatePropTimer.Stop()
        updatePropTimer.Start()
    End Sub
    ''' <summary>
    ''' Alpha values only affect drawing, so a redraw is enough. The cache is built with a width
    ''' argument, so only a width change rebuilds it.
    ''' </summary>
    Private Sub ApplyBufferedValues(sender As Object, e As EventArgs)
        updatePropTimer.Stop()
        ' Compared before the settings are overwritten. For example, a stored width of 3 and a
        ' pending width of 5 gives True, while an alpha-only edit leaves the widths equal.
        Dim widthChanged As Boolean = (PropagationGlobals.CurrentSettings.Width <> pendingPropWidth)
        ' Apply all pending values
        PropagationGlobals.CurrentSettings.PhoneAlpha = pendingPhoneAlpha
        PropagationGlobals.CurrentSettings.CWAlpha = pendingCWAlpha
        PropagationGlobals.CurrentSettings.DigiAlpha = pendingDigiAlpha
        PropagationGlobals.CurrentSettings.Width = pendingPropWidth
        ' Rebuild cache if width changed
        If widthChanged Then
            UpdatePropagationCacheAsync(PropagationGlobals.CurrentSettings.PropMinutesBack, PropagationGlobals.CurrentSettings.SelectedBand, PropagationGlobals.CurrentSettings.SelectedMode, PropagationGlobals.CurrentSettings.Width, False)
        End If
        Me.Invalidate() ' Redraw map
    End Sub
    ''' <summary>
    ''' Ignored during loading, because Map_Shown sets up the subscription then. Checking the box
    ''' subscribes and applies the radio's current band and mode at once. Unchecking unsubscribes.
    ''' </summary>
    Private Sub cbFollowRadio_CheckedChanged(sender As Object, e As EventArgs) Handles cbFollowRadio.CheckedChanged
        If MapFormIsLoading Then Exit Sub

        If cbFollowRadio.Checked Then
            AddHandler RadioState.BandModeChanged, AddressOf OnBandModeChanged
            OnBandModeChanged(RadioState.CurrentBand, RadioState.CurrentModeGroup)
        Else
            RemoveHandler RadioState.BandModeChanged, AddressOf OnBandModeChanged
        End If
    End Sub

    ''' <summary>
    ''' RadioState may raise the event off the UI thread, so the call is reposted through
    ''' BeginInvoke before touching any controls. The band and mode arguments are not used, because
    ''' PropBandModeChanged reads RadioState itself.
    ''' </summary>
    Private Sub OnBandModeChanged(band As String, mode As String)
        If InvokeRequired Then BeginInvoke(Sub() OnBandModeChanged(band, mode)) : Return
        PropBandModeChanged()
    End Sub

    ''' <summary>
    ''' Clearing MapFormIsLoading turns on the guarded handlers. When Form1.PropagationDisabled is
    ''' set, the method exits early, so the timer start, the first rebuild and the follow-radio
    ''' subscription below are all skipped.
    ''' </summary>
    Private Async Sub Map_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.MapFormIsLoading = False
        propagationTimer.Interval = 5000
        If Form1.PropagationDisabled Then Exit Sub  'don't auto load propagations
        Logger.WriteDebug("Map - Shown() - Propagation enabled - starting timer and build cache.", LogLevel.Info)
        ' Awaiting the delay returns control to the message loop, so the form finishes painting
        ' before the timer and the first cache build start.
        Await Task.Delay(1000)   'delay to give ui a chance to load
        propagationTimer.Start()
        UpdatePropagationCacheAsync(PropagationGlobals.CurrentSettings.PropMinutesBack, PropagationGlobals.CurrentSettings.SelectedBand, PropagationGlobals.CurrentSettings.SelectedMode, PropagationGlobals.CurrentSettings.Width, False)
        Me.Invalidate()

        If cbFollowRadio.Checked Then
            ' Removing before adding stops a duplicate subscription if
            ' cbFollowRadio_CheckedChanged already added one during the delay. Removing a handler
            ' that is not attached does nothing.
            RemoveHandler RadioState.BandModeChanged, AddressOf OnBandModeChanged
            AddHandler RadioState.BandModeChanged, AddressOf OnBandModeChanged
            OnBandModeChanged(RadioState.CurrentBand, RadioState.CurrentModeGroup)
        Else
            RemoveHandler RadioState.BandModeChanged, AddressOf OnBandModeChanged
        End If
    End Sub
End Class
