Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Cluster_TCI_Bridge

''' <summary>
''' The settings window of 002 through its own handlers: controls are found by name and clicked or
''' set as a user would, the INI is a temp file given to Form1's default instance (the one the
''' settings code reads as Form1.inifile).
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly ini As String = Path.Combine(Path.GetTempPath(), "ctbsettings-" & Guid.NewGuid().ToString("N") & ".ini")
    Private ReadOnly form As settings

    Private Shared Function Program() As Assembly
        Return GetType(settings).Assembly
    End Function

    ''' <summary>My.Forms.Form1 of 002 (Friend), whose inifile the settings code uses.</summary>
    Private Shared Function DefaultForm1() As Form1
        Dim forms = Program().GetType("Cluster_TCI_Bridge.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return CType(forms.GetType().GetProperty("Form1").GetValue(forms), Form1)
    End Function

    Public Sub New()
        File.WriteAllText(ini, "[General]" & vbLf & "RadioType=None" & vbLf & "[Misc]" & vbLf & "TelnetUser=DL1ABC" & vbLf & "Locator=JO31" & vbLf &
                          "[Telnet]" & vbLf & "Host=127.0.0.1" & vbLf & "Port=16609" & vbLf & "User=DL1ABC" & vbLf & "Password=" & vbLf & "Auto=1" & vbLf)
        DefaultForm1().inifile = ini
        form = New settings()
        form.Show()
        Application.DoEvents()
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Brings the control's tab to the front (a hidden button ignores PerformClick).</summary>
    Private Sub Front(c As Control)
        Dim p As Control = c
        Do Until p Is Nothing OrElse TypeOf p Is TabPage : p = p.Parent : Loop
        If p IsNot Nothing Then CType(p.Parent, TabControl).SelectedTab = CType(p, TabPage)
        Application.DoEvents()
    End Sub

    Private Sub Click(name As String)
        Dim b = Ctl(Of Button)(name)
        Front(b)
        b.PerformClick()
    End Sub

    Private Function IniValue(section As String, key As String) As String
        Dim inSection = False
        For Each line In File.ReadAllLines(ini)
            If line.StartsWith("[") Then inSection = (line = "[" & section & "]") : Continue For
            If inSection AndAlso line.StartsWith(key & "=") Then Return line.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub OpensWithIniValuesAndApplyWritesThemAndClusterPasswordMeets()
        Dim user = Ctl(Of TextBox)("tbTelnetUser")
        Assert.Equal("DL1ABC", user.Text)
        user.Text = "DL2XYZ"
        Dim grid = Ctl(Of DataGridView)("DataGridViewTelnet")
        Assert.Equal("127.0.0.1", grid.Rows(0).Cells("Host").Value)
        Front(grid)
        ' A second cluster typed into the new row, its AutoStart box left untouched.
        Dim newRow = grid.NewRowIndex
        For Each cell In {"Host=127.0.0.2", "Port=7300", "User=DL2NEW"}
            grid.CurrentCell = grid.Rows(newRow).Cells(cell.Split("="c)(0))
            grid.BeginEdit(True)
            grid.EditingControl.Text = cell.Split("="c)(1)
            grid.EndEdit()
        Next
        ' Typed into the first row, and applied without leaving it.
        grid.CurrentCell = grid.Rows(0).Cells("Password")
        grid.BeginEdit(True)
        grid.EditingControl.Text = "secret"
        ' Apply ends in Form1.stopAllConnections/initApp of a Form1 that never loaded here (an Async Sub):
        ' what it posts or rethrows afterwards is dropped, the INI is written before.
        Dim ctx = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New DropPosts())
        Click("btnapply")
        Threading.SynchronizationContext.SetSynchronizationContext(ctx)
        Assert.Equal("DL2XYZ", IniValue("Misc", "TelnetUser"))
        Dim stored = IniValue("Telnet", "Password")
        Assert.False(String.IsNullOrEmpty(stored))
        Assert.NotEqual("secret", stored)
        Assert.Contains("Host=127.0.0.2", File.ReadAllText(ini))
        ' The program's own cluster reader gets the password back.
        Dim clusters = CType(Program().GetType("Cluster_TCI_Bridge.helper").GetMethod("getClustersFromIni").Invoke(Nothing, Nothing), List(Of TelnetCluster))
        Assert.Equal("secret", clusters.Single().TelnetPassword)
        ' Shown again, the window reloads from the INI.
        user.Text = "changed"
        form.Hide() : form.Show()
        Assert.Equal("DL2XYZ", user.Text)
    End Sub

    <Fact>
    Public Sub OtherN1MMContestsDropTheCachedWorkedLists()
        Dim db = Path.ChangeExtension(ini, ".s3db")
        Using c As New System.Data.SQLite.SQLiteConnection($"Data Source={db};Version=3;"), cmd = c.CreateCommand()
            c.Open()
            cmd.CommandText = "CREATE TABLE DXLOG(ID INTEGER PRIMARY KEY, ContestNR INTEGER, Call TEXT, Mode TEXT, Band REAL);" &
                              "INSERT INTO DXLOG(ContestNR, Call, Mode, Band) VALUES (1,'DL1AB','USB',14),(2,'K1XX','CW',7)"
            cmd.ExecuteNonQuery()
        End Using
        File.AppendAllText(ini, "[QSOImport]" & vbLf & "Type=n1mm" & vbLf & "N1MMPath=" & db & vbLf & "N1MMContests=1" & vbLf)
        ' The worked list an earlier import of contest 1 left in the program's cache folder.
        Dim cache = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
        Directory.CreateDirectory(cache)
        Dim worked = Path.Combine(cache, "worked.callsigns.n1mm.sqlite.v2.json")
        File.WriteAllText(worked, "{""STALE1"":[]}")
        form.Hide() : form.Show()
        Dim contests = Ctl(Of ListBox)("lbN1MMContests")
        Front(contests)
        contests.SetSelected(1, True)
        Dim ctx = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New DropPosts())
        Click("btnapply")
        Threading.SynchronizationContext.SetSynchronizationContext(ctx)
        Assert.Equal("1,2", IniValue("QSOImport", "N1MMContests"))
        Assert.False(File.Exists(worked) AndAlso File.ReadAllText(worked).Contains("STALE1"))
        File.Delete(db)
    End Sub

    <Fact>
    Public Sub TypedLocatorIsKeptAtLowZoom()
        Dim loc = Ctl(Of TextBox)("tbLocator")
        Front(loc)
        loc.Text = "jn58td"
        loc.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loc, {New KeyEventArgs(Keys.Enter)})
        Assert.Equal("JN58td", loc.Text)
    End Sub

    <Fact>
    Public Sub CancelledNewTelnetRowIsGoneOnReopen()
        ' A user's clicks into the new row start a row; cancel; Setup again.
        Dim grid = Ctl(Of DataGridView)("DataGridViewTelnet")
        Front(grid)
        Dim r = grid.GetCellDisplayRectangle(grid.Columns("Host").Index, 1, False)
        Dim mouse = Sub(n As String) grid.GetType().GetMethod(n, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(MouseEventArgs)}, Nothing).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)})
        For i = 1 To 2 : mouse("OnMouseDown") : mouse("OnMouseUp") : mouse("OnMouseClick") : Application.DoEvents() : Next
        Click("btnClose")
        ' A grid error in the reload reaches this handler (without one, Mono's WinForms would exit).
        Dim thrown As Exception = Nothing
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(s, e) thrown = e.Exception
        AddHandler Application.ThreadException, onError
        form.Show()
        Application.DoEvents()
        RemoveHandler Application.ThreadException, onError
        Assert.Null(thrown)
        Assert.Equal(2, grid.Rows.Count)
        Assert.Equal("127.0.0.1", grid.Rows(0).Cells("Host").Value)
    End Sub

    <Fact>
    Public Sub ExitStopsConnectionsWhenNoClusterListWasRead()
        ' A first start (no INI at load) skips initApp, and a save with the telnet table unchanged reads no
        ' cluster list: Exit stops the telnet clusters as ApplicationShutdown does.
        Dim f1 = DefaultForm1()
        Form1.ISSManager = New ISSDataManager(f1)
        f1.telnetNeedsRestart = True
        f1.stopAllConnections()
        Assert.Empty(Form1.clusters)
    End Sub

    <Fact>
    Public Sub ArgbCalculatorFillsAndClearsColourFields()
        Ctl(Of NumericUpDown)("numARGBAlpha").Value = 128
        Dim argb = Ctl(Of TextBox)("tbARGBValue").Text
        Assert.Equal(Color.FromArgb(128, Ctl(Of Label)("lblRGBColor").BackColor).ToArgb().ToString(), argb)
        Click("Button5")
        Click("Button6")
        Click("Button7")
        Assert.Equal({argb, argb, argb}, {Ctl(Of TextBox)("tbGreylineColor").Text, Ctl(Of TextBox)("tbBeamColor").Text, Ctl(Of TextBox)("tbBeamColorCenter").Text})
        Click("Button9")
        Assert.Equal("", Ctl(Of TextBox)("tbBeamColor").Text)
        Assert.Equal(argb, Ctl(Of TextBox)("tbGreylineColor").Text)
    End Sub

    <Fact>
    Public Sub JoinedTogglesDoTheirJobs()
        Dim toggle = Ctl(Of Button)("btnTogglePasswordVisibility")
        Click("btnTogglePasswordVisibility")
        Assert.Equal("Hide Passwords", toggle.Text)
        Click("btnTogglePasswordVisibility")
        Assert.Equal("Show Passwords", toggle.Text)
        Ctl(Of NumericUpDown)("numNotifyAutoclose").Value = 0
        Assert.Equal(Color.Gray, Ctl(Of Label)("lblAutoclose").ForeColor)
        Ctl(Of CheckBox)("cbWebHires").Checked = True
        Dim iss = Ctl(Of CheckBox)("cbEnableISS")
        iss.Checked = False : iss.Checked = True
        Assert.True(Ctl(Of CheckBox)("cbWebISS").Enabled)
        iss.Checked = False
        Assert.False(Ctl(Of CheckBox)("cbWebISS").Enabled)
    End Sub

    Private Class DropPosts
        Inherits Threading.SynchronizationContext
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
        End Sub
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        File.Delete(ini)
    End Sub
End Class
