' Shows an update notice when a newer release is published. CheckVersionAsync waits two seconds,
' downloads a version string, and compares it with the running product version through
' CompareVersions. If the server version is higher, it posts a callback to the captured UI
' context; that callback saves the main form's TopMost, shows this form just offset from it, and
' starts the auto-close countdown. If the local version is higher, the main form's title gets a
' prerelease prefix. Either closing path puts the main form's TopMost back: the tick handler uses
' the saved value and the button reads the INI setting.
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading


Public Class updater
    Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' Holds the main form's TopMost value from before the notice lowered it, so the auto-close
    ''' path can restore it.
    ''' </summary>
    Dim mainTopMost As Boolean
    <DllImport("shell32.dll", EntryPoint:="ShellExecute", CharSet:=CharSet.Auto)> _
    Private Shared Function ShellExecute( _
       ByVal hWnd As IntPtr, _
       ByVal lpOperation As String, _
       ByVal lpFile As String, _
       ByVal lpParameters As String, _
       ByVal lpDirectory As String, _
       ByVal nShowCmd As Int32 _
        ) As Int32
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' The main form stays on top only when the INI value is exactly "1"; any other value,
        ' including a missing one, turns it off.
        If (helper.INI_ReadValueFromFile("Misc", "OnTop", "", Form1.inifile) = "1") Then
            Form1.TopMost = True
        Else
            Form1.TopMost = False
        End If

        Me.Close()

    End Sub

    Private Sub updater_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)

    End Sub

    Public Function CompareVersions(version1 As String, version2 As String) As Integer
        'This function compare two app version numbers

        Dim v1Parts As String() = version1.Split("."c)
        Dim v2Parts As String() = version2.Split("."c)

        For i As Integer = 0 To Math.Max(v1Parts.Length, v2Parts.Length) - 1
            Dim v1Value As Integer = If(i < v1Parts.Length, Integer.Parse(v1Parts(i)), 0)
            Dim v2Value As Integer = If(i < v2Parts.Length, Integer.Parse(v2Parts(i)), 0)

            If v1Value < v2Value Then
                Return -1
            ElseIf v1Value > v2Value Then
                Return 1
            End If
        Next

        Return 0
    End Function
    ''' <summary>
    ''' Counts ticks since the notice opened; it is reset to 0 at close so a later notice starts
    ''' fresh.
    ''' </summary>
    Dim timerCount As Int16

    Private Sub TimerAutoClose_Tick(sender As Object, e As EventArgs) Handles TimerAutoClose.Tick

        timerCount += 1
        ' The label shows the count before it is decremented. Tick 1 shows 6 and tick 6 shows 1,
        ' so the label counts down 6 to 1. On tick 7 the form closes.
        Button1.Text = "OK (" & CStr(closecounter) & ")"
        closecounter -= 1

        If (timerCount >= 7) Then
            timerCount = 0

            TimerAutoClose.Stop()
            Button1.Text = "OK"
            Me.Close()

            ' Restores the TopMost state that the callback saved before the notice lowered it.
            Form1.TopMost = mainTopMost
        End If
    End Sub

    Dim closecounter As Int16

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ShellExecute(Me.Handle, "open", "https://www.hamradio-tools.example/cluster-tci-bridge/", Nothing, Nothing, SW_SHOWNORMAL)
    End Sub

    Public Async Function CheckVersionAsync() As Task

        ' The two-second delay postpones the network check.
        Await Task.Delay(2000)

        Try
            Dim myVersion As String = Application.ProductVersion

            Dim versionFileUrl As String = "https://www.hamradio-tools.example/wordp/wp-content/uploads/cluster-tci-bridge-version.txt"

            Using client As New HttpClient()
                Dim serverVersion As String
                ' Sets the process-wide protocol to TLS 1.2 before the request is made.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                serverVersion = Await client.GetStringAsync(versionFileUrl)

                Select Case CompareVersions(myVersion, serverVersion)
                    Case Is < 0
                        ' Runs on the UI thread. It must be posted because the method reaches this
                        ' point after an await.
                        Dim action As SendOrPostCallback = Sub(state)
                                                               If (Form1.WindowState = FormWindowState.Minimized OrElse Form1.Visible = False) Then
                                                                   Form1.WindowState = FormWindowState.Normal
                                                                   Form1.ShowInTaskbar = True
                                                                   Form1.Show()
                                                               End If
                                                               mainTopMost = Form1.TopMost
                                                               ' Lowers the main form so this notice, which is set
                                                               ' TopMost below, appears above it.
                                                               Form1.TopMost = False
                                                               Form1.BringToFront()
                                                               Form1.Activate()

                                                               lblThisVersion.Text = myVersion
                                                               lblLatestVersion.Text = serverVersion

                                                               Dim formLeft As Integer = Form1.Left
                                                               Dim formTop As Integer = Form1.Top

                                                               lblTitle.Text = Application.ProductName & " - Update available"

                                                               closecounter = 6
                                                               Button1.Text = "OK (" & CStr(closecounter) & ")"

                                                               TimerAutoClose.Stop()
                                                               TimerAutoClose.Start()

                                                               Me.StartPosition = FormStartPosition.Manual
                                                               Me.Location = New Point(formLeft + 40, formTop + 40)

                                                               Me.TopMost = True
                                                               Me.ShowInTaskbar = True
                                                               Me.Show()
                                                               Me.BringToFront()
                                                               Me.Activate()
                                                           End Sub

                        ' Needs a non-null SynchronizationContext. That holds when the method is
                        ' started from the UI thread, because the await resumes on that context.
                        SynchronizationContext.Current.Post(action, Nothing)

                    Case Is > 0
                        ' Invoke marshals the title change onto the main form's thread.
                        Form1.Invoke(Sub() Form1.Text = "P R E R E L E A S E   " & Form1.Text)
                End Select

            End Using
        Catch ex As Exception
        End Try


    End Function
End Class
