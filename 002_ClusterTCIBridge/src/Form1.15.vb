' Runs the main window's startup from its Load event. It first captures the UI thread, hooks
' global exception and system-event handlers and styles the controls. It then reads logging
' switches from the INI file and loads country data, offering a download when cty.dat is absent,
' before calling initApp. Last, it shows the window, minimized when configured, and starts the
' background loops and timers. Because the handler is Async Sub, each Await hands control back to
' the message loop, so later steps run only after earlier awaited work completes.
Imports System.Diagnostics.Eventing
Imports System.Diagnostics.Eventing.Reader
Imports System.Diagnostics.Process
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Async Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sw As New Stopwatch()
        sw.Start()
        ' The UI thread id and SynchronizationContext are stored before any other setup, so code
        ' started later can tell whether it is on the UI thread and post work back to it.
        Me.uiThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Me.uiSynchronizationContext = Threading.SynchronizationContext.Current
        TCIinterface.RegisterUiOwner(Me)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        pbDonate.Anchor = AnchorStyles.Bottom

        'resize the left bottom corner objects
        LblCallsign.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        ' Current publishes this instance through a shared field before the managers that receive
        ' Me are built.
        Current = Me
        ISSManager = New ISSDataManager(Me)
        pbISSState.Image = My.Resources.iss_off

        MySunWeather = New SunWeather
        form1title = Application.ProductName + " by ZENRIDOR - V " + Application.ProductVersion
        Text = form1title
        BackColor = Color.FromArgb(20, 35, 45)
        MenuStripTheme.ApplyMenuStripBaseStyle(MenuStrip1)
        MenuStrip1.Renderer = New FormMenuRenderer

        LblRX0.Font = CustomFont.GetInstance(14, FontStyle.Regular, "LCDMU")
        LblRX1.Font = CustomFont.GetInstance(14, FontStyle.Regular, "LCDMU")

        LblRX0small.Font = CustomFont.GetInstance(10, FontStyle.Regular, "LCDMU")
        LblRX1small.Font = CustomFont.GetInstance(10, FontStyle.Regular, "LCDMU")


        TSMenuItemSWL.Visible = True

        ' The grid is initialized before AutoResizeColumns, and the fixed width for the dxfflag
        ' column is applied only when that column exists.
        InitializeDataGridViewSpots()
        DataGridViewSpots.AutoResizeColumns()
        If DataGridViewSpots.Columns.Contains("dxfflag") Then
            DataGridViewSpots.Columns("dxfflag").Width = 30
        End If
        InitSpotTable()

        DarkModeHelper.UseImmersiveDarkMode(Handle, True)
        AddHandler SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged
        AddHandler SystemEvents.UserPreferenceChanged, AddressOf OnUserPreferenceChanged
        ' The sanity timer ticks every 5000 ms, beside the PowerModeChanged and
        ' UserPreferenceChanged handlers added just before it.
        systemEventsSanityTimer.Interval = 5000
        AddHandler systemEventsSanityTimer.Tick, AddressOf SystemEventsSanityTimer_Tick
        systemEventsSanityTimer.Start()
        ' All three restart flags start True at load.
        restartTCI = True
        telnetNeedsRestart = True
        restartHamlib = True
        AddHandler RadioState.CurrentBandChanged, AddressOf OnCurrentBandChanged
        AddHandler RadioState.CurrentModeGroupChanged, AddressOf OnCurrentModeGroupChanged

        ' The INI default is an empty string, which goes through ParseOutputFilter like any other
        ' value.
        Logger.MinimumLogLevel = Logger.ParseOutputFilter(INI_ReadValueFromFile("Misc", "LogLevel", "", inifile))

        ' Only the exact value "1" enables the debug log; a missing key or any other text turns it
        ' off, and the Logger flag is set in both branches.
        If INI_ReadValueFromFile("Misc", "Debug", "", inifile) = "1" Then
            debugLog = True
            Logger.DebugEnabled = debugLog
            Logger.WriteDebug("Form1: Load() Start Debug Log", LogLevel.Info)
            Logger.WriteDebug("Form1: Load() Version: " & Application.ProductVersion, LogLevel.Info)
        Else
            debugLog = False
            Logger.DebugEnabled = debugLog
        End If

        If INI_ReadValueFromFile("Misc", "DebugConsole", "", inifile) = "1" Then
            debugConsole = True
            Logger.DebugConsole = debugConsole
            Logger.WriteDebug("Form1: Load() Start DebugConsole", LogLevel.Info)
            Logger.WriteDebug("Form1: Load() Version: " & Application.ProductVersion, LogLevel.Info)
        Else
            debugConsole = False
            Logger.DebugConsole = debugConsole
        End If
        StartUiFreezeWatchdog()
        InitializeDataGridViewCluster()
        EnsureDataGridViewHandlesOnUiThread(NameOf(Form1_Load))
        DetachDataGridViewSystemEventHandlers()
        checkRunningInstance()

        Logger.WriteDebug("Form1: Load() restoring window position", LogLevel.DebugLevel)
        tray.Visible = True

        Try
            Dim ctyPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cty.dat")
            ' Existence is recorded before the download prompt, so the update check below runs
            ' only for a file that was already present, not for one just downloaded.
            Dim hasCtyDat As Boolean = IO.File.Exists(ctyPath)

            If Not IO.File.Exists(ctyPath) Then
                Dim prompt As String = "CTY.dat is missing. Download the latest Big CTY country file from country-files.com?" & Environment.NewLine &
                                       Environment.NewLine &
                                       "If you choose No, CTB will use its bundled country data, which may be older."
                Dim answer As DialogResult = MessageBox.Show(Me, prompt, "Country data", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If answer = DialogResult.Yes Then
                    Dim downloaded As Boolean = Await CTYDataManager.DownloadMissingFileAsync(ctyPath)
                    ' A failed download only shows a warning, and loading continues with the
                    ' bundled data the prompt describes.
                    If Not downloaded Then
                        MessageBox.Show(
                            Me,
                            "Downloading CTY.dat failed. CTB will use its bundled country data." & Environment.NewLine &
                            Environment.NewLine &
                            "Please check your internet connection and write access to the application folder. See the debug log for details.",
                            "Country data",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
                    End If
                End If
            End If

            If hasCtyDat Then
                Await CheckCtyUpdateAsync(ctyPath)
            End If

            ' The manager loads from the application folder whether or not the file was
            ' downloaded.
            CTYManager = CTYDataManager.Load(AppDomain.CurrentDomain.BaseDirectory)
            Logger.WriteDebug($"Form1: CTY manager loaded ({CTYManager.ExactMatchCount} exact, {CTYManager.PrefixCount} prefixes)", LogLevel.Info)
            lblCountryCount.Text = "Countries loaded: " & CTYManager.UniqueCountryCount.ToString()

            For Each resultLine In CTYManager.RunSelfTests()
                Logger.WriteDebug("Form1: CTY self-test " & resultLine, LogLevel.DebugLevel)
            Next
        Catch ex As Exception
            Logger.WriteDebug("Form1: CTY manager load failed. ex=" & ex.Message, LogLevel.Error)
            lblCountryCount.Text = "Countries loaded: 0"
        End Try

        ' initApp is awaited only when the INI settings were loaded, so it runs after the country
        ' data step.
        If iniLoaded = True Then
            Await initApp()
        End If

        ' The version check is not awaited, so Load continues without waiting for it.
        updater.CheckVersionAsync()
        StartClusterLogCleanupTask()
        RemoveOldSpotsFromGrid()

        'autoscroll on
        SpotGridAutoScroll = True
        cbAutoscroll.Checked = True
        PositionGroupboxes()
        If INI_ReadValueFromFile("Misc", "HideOnStartup", "", inifile) = "1" Then
            Logger.WriteDebug("Form1: Load() Hide on Startup = true", LogLevel.DebugLevel)
            HideOnStartup = True
            ' Hidden start: at opacity 0 the form is shown, set to Normal, pumped, minimized and
            ' pumped again. Only then is it made opaque and visible, so it starts minimized
            ' without flashing on screen.
            Me.Opacity = 0 'workaround to start app hidden and preserve presistent window states
            Me.Show()
            Me.WindowState = FormWindowState.Normal
            Application.DoEvents()
            Me.WindowState = FormWindowState.Minimized
            Application.DoEvents()
            Me.Opacity = 1
            Me.ShowInTaskbar = True
            Me.Visible = True
            Me.WindowState = FormWindowState.Minimized
        Else
            Logger.WriteDebug("Form1: Load() Hide on Startup = false", LogLevel.DebugLevel)
            Me.Show()
            Me.Opacity = 1
            HideOnStartup = False
        End If

        ' Load user-defined map layers
        Logger.WriteDebug("Form1: Load() LoadUserMaps()", LogLevel.Info)
        LoadUserMaps()
        LogHouseKeeping()
        ' PropStore is created only when propagation is enabled; when it is disabled it is never
        ' assigned here.
        If Form1.PropagationDisabled = False Then
            PropStore = New PropagationStore()
            Logger.WriteDebug("Form1: PropagationStore initialized", LogLevel.Info)
        Else
            Logger.WriteDebug("Form1: PropagationStore not initialized - propagation disabled via settings", LogLevel.DebugLevel)
        End If
        Logger.WriteDebug("Form1: Load() Loading lotw/eqsl/clublog info async", LogLevel.DebugLevel)
        Users = New QslUserSources()

        ' Kick off background self-scheduling timer loop (non-blocking)
        Task.Run(AddressOf QslUserSources.StartBackgroundLoopAsync)
        ' The stopwatch stops here, so the time logged at the end covers awaited downloads,
        ' dialogs and initApp but not memory maintenance or the log timer start.
        sw.Stop()

        'start mem optimizer
        Logger.WriteDebug("Form1: Load() Initializing mem optimizer", LogLevel.DebugLevel)
        StartMemoryMaintenance()

        ' With a 100 ms interval, queued cluster log entries are handled by ProcessClusterLogQueue
        ' about ten times per second.
        clusterLogTimer.Interval = 100
        AddHandler clusterLogTimer.Tick, AddressOf ProcessClusterLogQueue
        clusterLogTimer.Start()
        Logger.WriteDebug("Form1: Load() LOAD FINISHED. Took " & sw.ElapsedMilliseconds & "ms", LogLevel.Info)

    End Sub
End Class
