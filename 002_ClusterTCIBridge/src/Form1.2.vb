' Holds the main form's shared plumbing: UI-thread marshalling helpers, a start flag and importer
' object for each log source, VFO frequency and mode properties that raise change events, several
' Windows Forms timers, startup loading, and TCI helper event wiring. Work from other threads
' reaches the UI through PostToUi, which runs inline on the UI thread, else posts through the
' captured SynchronizationContext, else falls back to BeginInvoke. At teardown,
' DetachDataGridViewSystemEventHandlers removes the grids' UserPreferenceChanged subscriptions by
' reflection and then purges leftovers from SystemEvents' internal table. The sanity timer's tick
' repeats that purge, and ReplaceTciHelper keeps the ConnectionStatusChanged subscription on
' whichever helper TCI currently holds.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.IO.Compression
Imports System.Management
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Security.Policy
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Threading.Tasks

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Shared Property IsRestarting As Boolean = False

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to the manager's events, and the read-only Hamlib
    ''' property lets callers use the manager without being able to replace it.
    ''' </summary>
    Private WithEvents _hamlib As HamlibManager
    Public ReadOnly Property Hamlib As HamlibManager
        Get
            Return _hamlib
        End Get
    End Property
    ''' <summary>
    ''' Each log source pairs a public ...ImportStarted flag with an importer object created along
    ''' with the form, so every importer already exists before any flag is set.
    ''' </summary>
    Public Property Log4OMImportStarted As Boolean = False
    Public AdifData As New AdifImporter()

    ' ADIF import buffer manipulations
    Public Property AdifImportStarted As Boolean = False
    Public Log4OMData As New Log4OMImporter()
    Public Property LogHXImportStarted As Boolean = False
    Public LogHXData As New LogHXImporter()
    Public Property N1MMImportStarted As Boolean = False
    Public N1MMData As New N1MMImporter()
    Public Property SwisslogImportStarted As Boolean = False
    Public SwisslogData As New SwisslogImporter()
    Public Property RUMLogNGImportStarted As Boolean = False
    Public RUMLogNGData As New RUMLogNGImporter()

    ' DXLog import buffer manipulations
    Public Property DXLogImportStarted As Boolean = False
    Public DXLogData As New DXLogImporter()

    ' Twigger import buffer manipulations
    Public Property TwiggerImportStarted As Boolean = False
    Public TwiggerData As New TwiggerImporter()

    ' QLog import buffer manipulations
    Public Property QLogImportStarted As Boolean = False
    Public QLogData As New QLogImporter()

    ' DXLab import buffer manipulations
    Public Property DXLabImportStarted As Boolean = False
    Public DXLabData As New DXLabImporter()

    Public QueryIsWorkedDXCC As Boolean = False
    Public TelnetOutputRestart As Boolean = True
    ''' <summary>
    ''' A ConcurrentQueue lets any thread enqueue cluster log lines without a lock; the Windows
    ''' Forms timers declared next always raise Tick on the UI thread.
    ''' </summary>
    Friend clusterLogQueue As New ConcurrentQueue(Of String)()
    Private clusterLogTimer As New System.Windows.Forms.Timer()
    Private systemEventsSanityTimer As New System.Windows.Forms.Timer()
    Public HideOnClose As Boolean = False
    Public ISSEnabled As Boolean = False
    Public telnetBindingSource As New BindingSource()
    Public TCISpotTextColor As Integer = -1
    Public beamAzimuth As Integer = 250
    Public telnetStatusList As New List(Of TelnetStatusInfo)()
    ''' <summary>
    ''' Dictionary is not thread-safe, so any access from more than one thread must hold
    ''' pendingClusterStatusLock.
    ''' </summary>
    Private pendingClusterStatusUpdates As New Dictionary(Of Integer, ClusterStatusSnapshot)()
    Private pendingClusterStatusLock As New Object()

    ' Centralized telnet console helpers

    Public Function InvokeAsync(ByVal action As Action) As Task
        ' Wraps BeginInvoke in a TaskCompletionSource so callers can await the action; the task
        ' completes only after the action has run on the UI thread, and an exception from the
        ' action faults the task instead of escaping on the UI thread.
        Dim tcs As New TaskCompletionSource(Of Object)()

        ' The CType to Action is needed because BeginInvoke takes a Delegate and, under Option
        ' Strict, a lambda has no delegate type of its own.
        BeginInvoke(CType(Sub()
                              Try
                                  action()
                                  tcs.SetResult(Nothing)
                              Catch ex As Exception
                                  tcs.SetException(ex)
                              End Try
                          End Sub, Action))

        Return tcs.Task
    End Function

    Private ReadOnly Property IsUiThread As Boolean
        Get
            ' Until uiThreadId is captured it is 0, so this returns False and callers marshal
            ' instead of running inline.
            Return uiThreadId <> 0 AndAlso Thread.CurrentThread.ManagedThreadId = uiThreadId
        End Get
    End Property

    Public Sub PostToUi(ByVal action As Action)
        If action Is Nothing Then
            Return
        End If

        ' On the UI thread the action runs synchronously; on the other paths it runs later, so
        ' callers must not rely on either timing.
        If IsUiThread Then
            action()
            Return
        End If

        ' Copying the field to a local means the null check and the Post see the same instance.
        Dim sc As SynchronizationContext = uiSynchronizationContext
        If sc IsNot Nothing Then
            sc.Post(Sub(state)
                        action()
                    End Sub, Nothing)
            Return
        End If

        ' Fallback: no captured SynchronizationContext. Marshal onto the UI thread if possible.
        If Not IsDisposed AndAlso IsHandleCreated Then
            BeginInvoke(CType(Sub() action(), Action))
        End If
    End Sub

    ' .NET can crash during teardown if a UserPreferenceChanged handler targets a control whose
    ' handle is already destroyed (common during exit / module reload). Detach before DataGridView.Dispose.
    Private Sub DetachDataGridViewSystemEventHandlers()
        DetachDataGridViewSystemEventHandlers(DataGridViewSpots, "DataGridViewSpots")
        DetachDataGridViewSystemEventHandlers(DataGridViewCluster, "DataGridViewCluster")

        ' Some nuanced .NET implementations leave the handler registered despite -= . Purge hard.
        PurgeDataGridViewSystemEventHandlers()
    End Sub

    ''' <summary>
    ''' Re-posts itself until it runs on the UI thread, because a control's handle must be created
    ''' on the thread that will own it.
    ''' </summary>
    Private Sub EnsureDataGridViewHandlesOnUiThread(ByVal context As String)
        If Not IsUiThread Then
            PostToUi(Sub() EnsureDataGridViewHandlesOnUiThread(context))
            Return
        End If

        EnsureDataGridViewHandleOnUiThread(DataGridViewSpots, "DataGridViewSpots", context)
        EnsureDataGridViewHandleOnUiThread(DataGridViewCluster, "DataGridViewCluster", context)
    End Sub

    Private Sub EnsureDataGridViewHandleOnUiThread(ByVal grid As DataGridView, ByVal gridName As String, ByVal context As String)
        If grid Is Nothing OrElse grid.IsDisposed Then
            Return
        End If

        Try
            ' Reading Handle forces the handle to be created if it does not exist yet; a failure
            ' is logged, not thrown.
            Dim h As IntPtr = grid.Handle
            Logger.WriteDebug(String.Format("Form1 - EnsureDataGridViewHandleOnUiThread({0}) context={1} handle=0x{2:X}", gridName, context, h.ToInt64()), LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug(String.Format("Form1 - EnsureDataGridViewHandleOnUiThread({0}) failed context={1}: {2}", gridName, context, ex.Message), LogLevel.Warn)
        End Try
    End Sub

    Private Sub DetachDataGridViewSystemEventHandlers(ByVal grid As DataGridView, ByVal gridName As String)
        If grid Is Nothing Then
            Return
        End If

        Dim removeAttempts As Integer = 0

        Try
            ' DataGridView may register multiple internal handlers over time. Target the base control type to avoid missing a concrete override.
            Dim methods As Reflection.MethodInfo() = GetType(DataGridView).GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            For Each method In methods
                If method.Name.IndexOf("UserPreference", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim ps As Reflection.ParameterInfo() = method.GetParameters()
                    ' The two IsAssignableFrom checks keep only methods whose parameters accept
                    ' Object and UserPreferenceChangedEventArgs, the shape of the handler
                    ' delegate.
                    If ps.Length = 2 AndAlso ps(0).ParameterType.IsAssignableFrom(GetType(Object)) AndAlso ps(1).ParameterType.IsAssignableFrom(GetType(UserPreferenceChangedEventArgs)) Then
                        ' With throwOnBindFailure set to False, a signature that will not bind
                        ' yields Nothing instead of an exception, and the method is skipped.
                        Dim handler = TryCast([Delegate].CreateDelegate(GetType(UserPreferenceChangedEventHandler), grid, method, False), UserPreferenceChangedEventHandler)
                        If handler IsNot Nothing Then
                            ' Each RemoveHandler removes at most one registration, so eight calls
                            ' clear up to eight duplicate subscriptions; calls with no match do
                            ' nothing, which means removeAttempts counts matching methods, not
                            ' actual removals.
                            For i As Integer = 1 To 8
                                RemoveHandler SystemEvents.UserPreferenceChanged, handler
                            Next
                            removeAttempts += 1
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Logger.WriteDebug(String.Format("Form1 - DetachDataGridViewSystemEventHandlers({0}) failed: {1}", gridName, ex.Message), LogLevel.Warn)
        End Try

        Logger.WriteDebug(String.Format("Form1 - DetachDataGridViewSystemEventHandlers({0}) removeAttempts={1}", gridName, removeAttempts), LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Reaches into SystemEvents' private static handler dictionary, whose value for the
    ''' UserPreferenceChanged key is a list of entries, each holding its delegate in a _delegate
    ''' field; if any of these pieces is missing, it returns 0 and changes nothing.
    ''' </summary>
    Private Function PurgeDataGridViewSystemEventHandlers() As Integer
        Dim purged As Integer = 0

        Try
            Dim smeType As Type = GetType(SystemEvents)

            ' Internal SystemEvents event fields (names may vary by framework version)
            Dim evUserPref = smeType.GetField("OnUserPreferenceChangedEvent", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
            Dim handlersField = smeType.GetField("_handlers", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
            Dim lockField = smeType.GetField("eventLockObject", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)

            If evUserPref Is Nothing OrElse handlersField Is Nothing Then
                Return 0
            End If

            Dim evObj = evUserPref.GetValue(Nothing)
            Dim handlersObj = TryCast(handlersField.GetValue(Nothing), IDictionary)

            If evObj Is Nothing OrElse handlersObj Is Nothing OrElse Not handlersObj.Contains(evObj) Then
                Return 0
            End If

            ' Locks on SystemEvents' own lock object when it is found, otherwise on the dictionary
            ' itself, so the list is not edited while SystemEvents walks it.
            Dim eventLock As Object = If(lockField IsNot Nothing, lockField.GetValue(Nothing), Nothing)

            If eventLock Is Nothing Then
                eventLock = handlersObj
            End If

            SyncLock eventLock
                Dim list = TryCast(handlersObj(evObj), IList)
                If list Is Nothing Then
                    Return 0
                End If

                ' Walks backwards so RemoveAt never shifts an index not yet visited: with three
                ' entries, removing index 2 leaves indices 1 and 0 still valid.
                For i As Integer = list.Count - 1 To 0 Step -1
                    Dim entry = list(i)
                    If entry Is Nothing Then
                        Continue For
                    End If

                    Dim entryType = entry.GetType()
                    Dim delField = entryType.GetField("_delegate", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    Dim del = TryCast(If(delField IsNot Nothing, delField.GetValue(entry), Nothing), [Delegate])

                    ' Removes entries targeting any DataGridView instance, not only
                    ' DataGridViewSpots and DataGridViewCluster.
                    If del IsNot Nothing AndAlso TypeOf del.Target Is DataGridView Then
                        list.RemoveAt(i)
                        purged += 1
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteDebug("Form1 - PurgeDataGridViewSystemEventHandlers failed: " & ex.Message, LogLevel.Warn)
        End Try

        If purged > 0 Then
            Logger.WriteDebug(String.Format("Form1 - PurgeDataGridViewSystemEventHandlers purged={0}", purged), LogLevel.Warn)
        End If

        Return purged
    End Function

    ''' <summary>
    ''' Repeats the purge on every tick and discards the returned count.
    ''' </summary>
    Private Sub SystemEventsSanityTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        PurgeDataGridViewSystemEventHandlers()
    End Sub

    ' Event for when FreqVFOA changes
    Public Event FreqVFOAChanged(ByVal newFreqVFOA As Double)

    ''' <summary>
    ''' The event fires only when the stored value changes, and after the field is updated, so
    ''' handlers that read FreqVFOA see the new value; assigning the same Double again does nothing.
    ''' </summary>
    Public Property FreqVFOA As Double
        Get
            Return _freqVFOA
        End Get
        Set(ByVal value As Double)
            If _freqVFOA <> value Then
                _freqVFOA = value
                ' Raise the event when FreqVFOA changes
                RaiseEvent FreqVFOAChanged(_freqVFOA)
            End If
        End Set
    End Property

    ' Event for when FreqVFOB changes
    Public Event FreqVFOBChanged(ByVal newFreqVFOB As Double)

    Public Property FreqVFOB As Double
        Get
            Return _freqVFOB
        End Get
        Set(ByVal value As Double)
            If _freqVFOB <> value Then
                _freqVFOB = value
                ' Raise the event when FreqVFOB changes
                RaiseEvent FreqVFOBChanged(_freqVFOB)
            End If
        End Set
    End Property

    ' Event for when modeVFOA changes
    Public Event ModeVFOAChanged(ByVal newModeVFOA As String)

    Public Property modeVFOA As String
        Get
            Return _modeVFOA
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no ModeVFOAChanged.
            If _modeVFOA <> value Then
                _modeVFOA = value
                ' Raise the event when modeVFOA changes
                RaiseEvent ModeVFOAChanged(_modeVFOA)
            End If
        End Set
    End Property

    ' Event for when modeVFOB changes
    Public Event ModeVFOBChanged(ByVal newModeVFOB As String)

    Public Property modeVFOB As String
        Get
            Return _modeVFOB
        End Get
        Set(ByVal value As String)
            If _modeVFOB <> value Then
                _modeVFOB = value
                ' Raise the event when modeVFOB changes
                RaiseEvent ModeVFOBChanged(_modeVFOB)
            End If
        End Set
    End Property
    ''' <summary>
    ''' These intervals come out to status updates every 200 ms, spot table flushes about eight
    ''' times a second, and a SWL CSV check every 3 seconds.
    ''' </summary>
    Private WithEvents clusterStatusUpdateTimer As New System.Windows.Forms.Timer() With {.Interval = 200}
    Private WithEvents spotTableFlushTimer As New System.Windows.Forms.Timer() With {.Interval = 125}
    Private WithEvents swlCsvCheckTimer As New System.Windows.Forms.Timer() With {.Interval = 3000}

    Private _sWLSpotsLastSentTime As DateTime
    ''' <summary>
    ''' The event carries the current SWLSpotsLastSentCount, so the count must be set before this
    ''' time if handlers are to see the matching count.
    ''' </summary>
    Public Property SWLSpotsLastSentTime As DateTime
        Get
            Return _sWLSpotsLastSentTime
        End Get
        Set(ByVal value As DateTime)
            If _sWLSpotsLastSentTime <> value Then
                _sWLSpotsLastSentTime = value
                RaiseEvent SWLSpotsSent(_sWLSpotsLastSentTime, SWLSpotsLastSentCount)
            End If
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent must run first so the controls exist when double buffering recurses
    ''' through them; AttachTciHelper subscribes to whatever TCI holds at construction and skips
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        EnableDoubleBufferingForAllControls(Me)
        AttachTciHelper(TCI)
        helper.LoadEmbeddedDll()
    End Sub

    ''' <summary>
    ''' The form is hidden and fully transparent while the ini path is built and the saved position
    ''' restored, so it never appears at a default spot first; MyBase.OnLoad runs last, so Load
    ''' handlers see these settings already applied.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Me.Visible = False
        Opacity = 0
        currdir = Application.StartupPath
        inifile = currdir & "\" & Application.ProductName & ".ini"
        StartupLocationCheck.ShowWarning(Me, currdir, inifile)
        ' checkINIExists runs before the version is written, which would create the file, and
        ' opens the settings form when there is none.
        settingsForm = New settings()
        helper.checkINIExists(inifile)
        helper.INI_WriteValueToFile("General", "Version", Application.ProductVersion, inifile)
        StartPosition = FormStartPosition.Manual
        RestorePosition(Me, Application.ProductName)
        WindowState = FormWindowState.Normal
        MyBase.OnLoad(e)
    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
    End Sub

    Private Sub AttachTciHelper(ByVal helper As TciHelper)
        If helper IsNot Nothing Then
            AddHandler helper.ConnectionStatusChanged, AddressOf OnTciConnectionStatusChanged
        End If
    End Sub

    Private Sub DetachTciHelper(ByVal helper As TciHelper)
        If helper IsNot Nothing Then
            RemoveHandler helper.ConnectionStatusChanged, AddressOf OnTciConnectionStatusChanged
        End If
    End Sub

    ''' <summary>
    ''' Detaching before the swap stops the old helper's status events from reaching the form;
    ''' passing Nothing leaves no subscription at all.
    ''' </summary>
    Private Sub ReplaceTciHelper(ByVal newHelper As TciHelper)
        DetachTciHelper(TCI)
        TCI = newHelper
        AttachTciHelper(TCI)
    End Sub

End Class
