' Holds the state of the main window: the shared and per-instance settings, the connection and UI
' bookkeeping, the buffers and caches used when spots arrive, the designer-created controls, and
' two native Windows imports. Most settings are plain public fields, so other forms and helpers
' can read and write them directly. Fields marked Shared belong to the type, not to one window, so
' they stay reachable when no Form1 reference is at hand. Several private locks and cancellation
' sources sit beside the lists, tables and background tasks they are paired with. The two
' DllImport declarations give access to the foreground window handle and to process minidump
' writing.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Diagnostics
Imports System.Data.SQLite
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports GMap.NET
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Runtime.Versioning

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared handle to the running window; it stays Nothing until some code assigns it, so callers
    ''' must check it first.
    ''' </summary>
    Public Shared Current As Form1
    ''' <summary>
    ''' Stored as a Long tick count rather than a DateTime, so it can be read and written with
    ''' Interlocked across threads in one atomic operation.
    ''' </summary>
    Private uiHeartbeatUtcTicks As Long
    ''' <summary>
    ''' Cancels the task in the next field; the two are created and disposed together.
    ''' </summary>
    Private uiFreezeWatchdogCts As CancellationTokenSource
    Private uiFreezeWatchdogTask As Task
    Private uiFreezeWatchdogLoggedBlocked As Boolean
    Private uiFreezeDumpWritten As Boolean
    Private lastUiPulseLoggedUtc As DateTime
    ''' <summary>
    ''' Each activity area below is a pair: a Long tick stamp and a short text, so the stamp says
    ''' when something last happened and the text says what it was.
    ''' </summary>
    Private lastReconnectActivityUtcTicks As Long
    Private lastReconnectActivityInfo As String
    Private lastMapActivityUtcTicks As Long
    Private lastMapActivityInfo As String
    Private lastIssActivityUtcTicks As Long
    Private lastIssActivityInfo As String
    Private lastGlobeActivityUtcTicks As Long
    Private lastGlobeActivityInfo As String
    Private lastUiMessageUtcTicks As Long
    Private lastUiMessageInfo As String
    Private lastUiIdleUtcTicks As Long
    Private lastUiIdleInfo As String
    Private uiIdleHooked As Boolean
    ''' <summary>
    ''' Created together with the form, so it is never Nothing while the window exists.
    ''' </summary>
    Public TCI As New TciHelper
    Private lastTciStatusState As String
    Private lastTciStatusText As String
    Private lastTciVisualState As String
    Private lastTciTrayState As String
    Public HideRadioBox As Boolean
    ''' <summary>
    ''' Shared, so one value covers every instance of the form.
    ''' </summary>
    Public Shared TCISend100OnConnect As Boolean
    Public AppRestartRequested As Boolean
    Public Shared MapSpotFontRatio As Double
    Public Shared MapSpotRectWidthRatio As Double
    Public Shared MapSpotRectHeightRatio As Double
    Public HideOnStartup As Boolean
    ''' <summary>
    ''' A plain List is not synchronized, so any thread that adds or removes clusters must
    ''' coordinate with readers itself.
    ''' </summary>
    Public Shared clusters As New List(Of TelnetCluster)
    Public Shared isShuttingDown As Boolean
    Public Shared debugLog As Boolean
    Public Shared debugConsole As Boolean
    Private lastUiPhase As String
    Private lastUiPhaseUtc As DateTime
    ''' <summary>
    ''' Typed as Object, so callers must cast it to the real state type before using its members.
    ''' </summary>
    Public commStateTCI As Object
    Public commStateHamlib As Object
    Public Shared spotTable As DataTable
    Public udpoutactivated As Boolean
    Public udpoutip As String
    ''' <summary>
    ''' Kept as text, not a number, so it must be parsed before use as a socket port.
    ''' </summary>
    Public udpoutport As String
    Public myUDPOut As New myUDPClass
    Public Shared UDPOutSendAll As Boolean
    Public SkimmerMode As Boolean
    Public SkimmerTime As Integer
    Public SkimmerFreq As Integer
    Public SkimmerIgnoreSpotter As Boolean
    Public RxUDPIPStr As String
    Public RxUDPPort As Integer
    Public RxUDPEnabled As Boolean
    Public PassThruUDPIP As String
    Public PassThruUDPPort As Integer
    Public PassThruUDPEnabled As Boolean
    Public AdifPath As String ' QSO-Log ADIF File
    Public Log4OMPath As String
    Public LogHXPath As String
    Public LogHXTable As String
    Public SwisslogPath As String
    Public RUMLogNGPath As String
    Public DXLogPath As String
    Public TwiggerPath As String
    Public QLogPath As String
    Public DXLabPath As String
    Public N1MMPath As String
    Public N1MMContests() As String
    Public AlarmSoundType As Integer
    Public AlarmSoundFile As String
    Public AlarmWindowsNotify As Boolean
    Public AlarmDXCC As Boolean
    Public AlarmBand As Boolean
    Public AlarmBandMode As Boolean
    Public NotifyAutoClose As Integer
    Public NotifyPos As String
    ''' <summary>
    ''' Shared, so it outlives any single form instance.
    ''' </summary>
    Public Shared PropStore As PropagationStore
    Public Shared MaxSpotAge As Integer
    Public Shared PropagationDisabled As Boolean
    Public MySunWeather As SunWeather
    ''' <summary>
    ''' Lock object for MySunWeather; code that reads or replaces that value under this lock stays
    ''' consistent with other holders of it.
    ''' </summary>
    Public MySunWeatherLock As New Object
    Public appname As String
    Public Shared RadioType As String 'DEPRECATED
    Public Shared HamlibRadio As Integer
    Public Shared HamlibPort As String
    Public Shared HamlibBaud As String
    Private HamlibConnecting As Boolean
    ''' <summary>
    ''' ReadOnly, so the monitor object can never be swapped, and every thread that locks it
    ''' contends on the same instance.
    ''' </summary>
    Private ReadOnly hamlibLock As New Object
    ''' <summary>
    ''' These filter arrays can be Nothing until assigned, so readers should test for that before
    ''' checking membership.
    ''' </summary>
    Public disabledModesArray() As String
    Public disabledBandsArray() As String
    Public DisabledSpotterContinentsArray() As String
    Public DisabledDXContinentsArray() As String
    Public HideInTaskbar As Boolean 'After startup Window doesn't show in Taskbar
    Public Shared TCINoMode As Boolean
    Public Shared TCISpotNoMode As Boolean
    Public Shared HamlibNoMode As Boolean
    Public Shared gbRawHidden As Boolean
    Public Shared gbTelnetHidden As Boolean
    Public Shared gbTCIHidden As Boolean
    Public QSOImportType As String
    Public LogAutoReload As Boolean
    Public LogAutoReloadMinutes As Integer
    Public SpotClickToN1MM As Boolean
    Public SpotClickToN1MMWindowSignature As String
    Public SpotClickToN1MMWindowClass As String
    Public SpotClickToN1MMEditClass As String
    ''' <summary>
    ''' Raw Win32 window handle; IntPtr.Zero means none is known.
    ''' </summary>
    Public SpotClickToN1MMWindowHandle As IntPtr
    Public Shared Users As QslUserSources
    Public TelnetSrv As TelnetServer
    Public TelnetOutputEnabled As Boolean
    Public TelnetOutputPort As String
    Public TelnetOutputIP As String
    Public Shared TelnetOutputForwardTo As String
    Public TelnetOutputRaw As Boolean
    Public Shared TelnetOutputNoLogin As Boolean
    ' SWL-Threading
    Public SWLAutostart As Boolean
    Public useSpecialHamBandsInSWL As Boolean
    ''' <summary>
    ''' Set once the online check has finished, so it is not run again.
    ''' </summary>
    Private swlOnlineCheckCompleted As Boolean ' Flag to track if we've already determined online status
    Private swlDataAlreadyLoaded As Boolean ' Flag to track if data has been loaded once
    ' NEW: Startup coordination flags
    Private swlInitializationTask As Task(Of Boolean)        ' Background initialization task
    ''' <summary>
    ''' Guard flag that blocks a second SWL window from opening while one is already being created.
    ''' </summary>
    Private swlWindowOpening As Boolean             ' Prevent multiple window instances
    Private requestedStartMap As String
    '++ Cluster Log
    Public Shared ISSManager As ISSDataManager
    ''' <summary>
    ''' Backing fields for the VFO A/B frequency and mode values.
    ''' </summary>
    Private _freqVFOA As Double
    ' Ereignis für die Änderung von FreqVFOA
    ' Ereignis für die Änderung von FreqVFOB
    Private _freqVFOB As Double
    Private _modeVFOA As String
    Private _modeVFOB As String
    Public restartTCI As Boolean
    Public telnetNeedsRestart As Boolean
    Public telnetUser As String
    Public restartHamlib As Boolean
    Public GlobalReceivedSpots As Long
    Public homelocator As String
    Public homelocatorLat As Double
    Public homelocatorLon As Double
    Public TCIPowerOn As Boolean
    Public fromSetup As Boolean
    Public TCIIP As String
    Public TCIPort As String
    Public TCISpotColor As Integer
    Public SendOnlyFiltered As Boolean
    Public webserverEnabled As Boolean
    Public webip As String
    Public webport As String
    Public webrenderspots As Boolean
    Public webrendergreyline As Boolean
    Public webrendertwilightlines As Boolean
    Public webgreylinelegend As Boolean
    Public webmap As String
    Public webblobs As Boolean
    Public weblat As Double
    Public weblon As Double
    Public webzoom As Double
    Public webhires As Boolean
    Public webiss As Boolean
    Public webbeam As Boolean
    Public webrenderaurora As Boolean
    Public PSTEnabled As Boolean
    Public PSTIP As String
    Public PSTPort As String
    Public PSTAutosend As Boolean
    Public beamWidth As Integer
    ''' <summary>
    ''' Both values are captured on the UI thread; comparing a thread ID with this value, or posting
    ''' through this context, lets background work find or reach that thread.
    ''' </summary>
    Private uiThreadId As Integer
    Private uiSynchronizationContext As SynchronizationContext
    ' ### Added to handle spots in a special thread ###
    ' Invoke() is facing problems when handled directly within the spots thread

    ' New process interface --> Processing via spot list in the new thread

    ' Tightly knit with the threads: Adding batches to the datatable - or make it parallel worksafe
    ' ###
    Private Const SpotTableFlushChunkSize As Integer = 25
    ''' <summary>
    ''' Each entry is an object array holding one spot row's values. The list is filled by
    ''' spot-handling threads and guarded by the lock below, since List is not thread-safe.
    ''' </summary>
    Private ReadOnly pendingSpotEntries As New List(Of Object())
    Private ReadOnly pendingSpotEntriesLock As New Object
    Public CallsignColors As New List(Of CallsignColorData)
    Public lastActiveClusterID As String
    ''' <summary>
    ''' A HashSet holds each string once, so adding a key already present is a no-op.
    ''' </summary>
    Public Shared spotSet As HashSet(Of String)
    Private currdir As String
    Public inifile As String
    Public iniLoaded As Boolean
    Public ontopState As Boolean
    Public recnrStr As String

    ' ==== NEW: Frequency based color coding ====
    Private frequencyColorMappings As New List(Of FrequencyColorMapping)
    Public FreqMan As New FrequencyManager
    ' ==== NEW: ignore Spot by bandmodes ====
    Private ignoreSpotBandMode As New List(Of IgnoreSpotBandMode)
    ' If the settings window is opened from TCI event ClickedOnSpot, we need to store the spotlist-data to a "processing thread"
    Public settingsForm As settings
    ''' <summary>
    ''' The two flags after these fields tell a close started by code apart from one started by the
    ''' user.
    ''' </summary>
    Private tickerWindow As TickerWebViewForm
    Private globeMapWindow As GlobeMapForm
    Private isClosingTickerFromCode As Boolean
    Private isClosingGlobeMapFromCode As Boolean
    Public Const DefaultTickerSpeed As Integer = 4           ' max. 10
    Public Const DefaultTickerSpotLimit As Integer = 10       ' 5-20
    Public TickerSpeed As Integer                            ' 1-10
    Public TickerSpotLimit As Integer                        ' 5-20
    Public TickerEnabled As Boolean
    Public GlobeMapEnabled As Boolean
    Public CTYManager As CTYDataManager
    ''' <summary>
    ''' Prefix or callsign to country for SQLiteImporter and ReadLogHXLog (neither is called yet); nothing fills it.
    ''' </summary>
    Public Shared countryDictionary As New Dictionary(Of String, CountryInfo)
    Public CallsignColorXMLLoadedHash As String
    Public form1title As String
    Public showSpotterCountry As Boolean
    Public showQSLUser As Boolean
    Public hideCountryFlag As Boolean
    Private countryFlagResolver As CountryFlagResolver
    ''' <summary>
    ''' Keyed by string, caching a latitude/longitude pair so the same location does not have to be
    ''' worked out again.
    ''' </summary>
    Private ReadOnly globeMapSpotterLocationCache As New Dictionary(Of String, (Latitude As Double, Longitude As Double))
    ''' <summary>
    ''' Caches a data-URI string per key so each flag image is encoded only once.
    ''' </summary>
    Private ReadOnly globeMapFlagDataUriCache As New Dictionary(Of String, String)
    Private clusterStartButtonImage As Image
    Private clusterStopButtonImage As Image
    Public SpotGridAutoScroll As Boolean
    Public mapAutostart As Boolean
    Public ShowOnlyCurrentBand As Boolean  ' Flag for band filtering
    Public ShowOnlyCurrentModeGroup As Boolean
    Public ClearOnBandChange As Boolean
    Public ClearOnModeGroupChange As Boolean
    Public scrollFromCode As Boolean
    ' ==== NEW: SWL data storage for precise spot management ====
    Public Shared SWLDataList As New List(Of SWLData)
    Public SWLEnabled As Boolean
    Public SWLSpotColor As Integer
    Public SWLSpotsLastSentCount As Integer
    ' Farben und Zustände
    Public colorWorked, colorNewOne, colorNewBand, colorNewBandMode As Color
    Public colorWorkedFG, colorNewOneFG, colorNewBandFG, colorNewBandModeFG As Color
    Private chkWorked As CheckBox, chkNewOne As CheckBox, chkNewBand As CheckBox, chkNewBandMode As CheckBox
    ''' <summary>
    ''' Raised with the SWLSpotsSentEventHandler delegate signature; subscribers get no call when
    ''' nothing is attached.
    ''' </summary>
    Public Event SWLSpotsSent As SWLSpotsSentEventHandler
    ' ==== NEW: Variables for spots window control ====
    Private originalDataGridViewSpotsTop As Integer
    Private originalDataGridViewSpotsHeight As Integer
    Private spotsControlsVisible As Boolean
    Private lastSortDirection As System.ComponentModel.ListSortDirection
    Private watchDogTicks As Integer
    ' ==== NEW: Windows message constants for forced shutdown ====
    Private Const WM_CUSTOM_SHUTDOWN As Integer = &H401
    ''' <summary>
    ''' WM_SYSCOMMAND together with SC_CLOSE identifies a close request made from the window's
    ''' system menu or title-bar button.
    ''' </summary>
    Private Const WM_SYSCOMMAND As Integer = &H112
    ''' <summary>
    ''' WM_SETTINGCHANGE is broadcast by Windows when system settings change, such as the light/dark
    ''' theme.
    ''' </summary>
    Private Const WM_SETTINGCHANGE As Integer = &H1A ' New message for settings change to dark mode
    Private Const SC_CLOSE As Integer = &HF060
    Private userInitiatedClose As Boolean
    Private isUserSelecting As Boolean
    Private lastSortedColumn As DataGridViewColumn
    Private lastSortOrder As SortOrder
    Public userScrollingRTB As Boolean
    Public scrollFromTelnetCluster As Boolean
    Public LEDTCIColor As Color
    Public LEDTelnetColor As Color
    ''' <summary>
    ''' Shared and ReadOnly, so every instance locks the same object around grid updates.
    ''' </summary>
    Private Shared ReadOnly dataGridLock As New Object
    ''' <summary>
    ''' Shared flag set once shutdown has begun, so a second trigger can see it and return early.
    ''' </summary>
    Public Shared shutdownAlreadyCalled As Boolean
    Private line As String
    ' SWL data management improvements
    Private _cancellationTokenSourceSWLTask As CancellationTokenSource
    Private _periodicSWLTask As Task
    Private ReadOnly _swlTaskLock As New Object
    ''' <summary>
    ''' Records the GUIDs of SWL entries already sent; a GUID that is already present is not added
    ''' again.
    ''' </summary>
    Private sentSWLGuids As New HashSet(Of Guid)
    ''' <summary>
    ''' Shared cached copy of the spot table, guarded by _spotLock.
    ''' </summary>
    Private Shared _cachedSpots As DataTable
    Private Shared ReadOnly _spotLock As New Object
    ''' <summary>
    ''' A System.Threading.Timer calls back on a thread-pool thread, not the UI thread, so its
    ''' callback must marshal any control access.
    ''' </summary>
    Private memTimer As System.Threading.Timer
    Private lastMemCleanup As DateTime
    ''' <summary>
    ''' Memory limits in megabytes, one for the managed heap and one for the process working set.
    ''' </summary>
    Private Const MAX_MANAGED_MB As Double = 300
    Private Const MAX_WORKINGSET_MB As Double = 500
    ''' <summary>
    ''' Designer container that owns components created in InitializeComponent, so they are disposed
    ''' with the form.
    ''' </summary>
    Private components As IContainer
    ''' <summary>
    ''' WithEvents lets handler methods attach to these controls with Handles clauses.
    ''' </summary>
    Friend WithEvents cbAutoscroll As CheckBox
    Friend WithEvents UserSelectAutoScrollTimer As System.Windows.Forms.Timer
    Friend WithEvents TSMenuItemMap As ToolStripMenuItem
    Friend WithEvents TSMenuItemGlobeMap As ToolStripMenuItem
    Friend WithEvents lblWebserverInfo As Label
    Friend WithEvents pbISSState As PictureBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents lblSWLCount As Label
    Friend WithEvents lblSWL As Label
    Friend WithEvents TSMenuItemSWL As ToolStripMenuItem
    Friend WithEvents pbDonate As PictureBox
    Friend WithEvents GroupBoxSpots As GroupBox
    Friend WithEvents GroupBoxRaw As GroupBox
    Friend WithEvents LblCallsign As Label
    Friend WithEvents lblTelnetOutput As Label
    Friend WithEvents lblADIFInfo As Label
    Friend WithEvents lblSpotTableCount As Label
    Friend WithEvents LblRX1small As Label
    Friend WithEvents LblRX0small As Label
    Friend WithEvents logReloadTimer As System.Windows.Forms.Timer
    Friend WithEvents TimerUIHeartbeat As System.Windows.Forms.Timer
    Friend WithEvents TSMenuItemTicker As ToolStripMenuItem
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn7 As DataGridViewTextBoxColumn

    ''' <summary>
    ''' Returns the handle of the window the user is working in; it can be IntPtr.Zero when no
    ''' window has focus.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' Writes a dump of a process to an open file handle. SetLastError:=True lets
    ''' Marshal.GetLastWin32Error report why a call returned False.
    ''' </summary>
    <DllImport("dbghelp.dll", EntryPoint:="MiniDumpWriteDump", SetLastError:=True)>
    Private Shared Function MiniDumpWriteDump(hProcess As IntPtr, processId As Integer, hFile As IntPtr, dumpType As MiniDumpType, exceptionParam As IntPtr, userStreamParam As IntPtr, callbackParam As IntPtr) As Boolean
    End Function

End Class
