' Writes a clicked spot's callsign straight into the text box of a running logger window using
' Win32 window messages. HandleReceivedSpotClick normalizes the call, and FindN1MMWindow finds a
' target: first the handle cached in Form1.SpotClickToN1MMWindowHandle, then a scored match
' against the window class, edit class and signature stored on Form1, then the best window judged
' by title alone. SetCallsignIntoN1MM writes the text and reads it back. On failure
' helper.SendCallToN1MM is called; on success a background check restores the call if the box is
' cleared soon afterwards. CaptureForegroundSelection lets a caller record which window should be
' the target.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Public Module N1MMBridge
    ''' <summary>
    ''' Class-name prefix of WinForms edit controls; FindFirstEditChild ignores every child whose
    ''' class does not start with it.
    ''' </summary>
    Private Const EditClassPrefix As String = "WindowsForms10.EDIT."
    Private Const WM_SETTEXT As Integer = &HC
    Private Const WM_GETTEXT As Integer = &HD
    Private Const WM_GETTEXTLENGTH As Integer = &HE
    ''' <summary>
    ''' The persistence check runs at most four rounds, each starting with a 300 ms sleep, so about
    ''' 1.2 s of waiting before the final fallback.
    ''' </summary>
    Private Const PersistVerifyAttempts As Integer = 4
    Private Const PersistVerifyDelayMs As Integer = 300
    ' Callsign of the most recently scheduled persistence check.
    Private latestPersistCallsign As String

    ''' <summary>
    ''' Callback shapes for EnumWindows and EnumChildWindows: returning True continues the
    ''' enumeration and False stops it.
    ''' </summary>
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Private Delegate Function EnumChildProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function EnumWindows(lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function EnumChildWindows(hWndParent As IntPtr, lpEnumFunc As EnumChildProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' This overload marshals a string as lParam, for WM_SETTEXT.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function

    ''' <summary>
    ''' This overload passes a StringBuilder as the receive buffer, for WM_GETTEXT.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As StringBuilder) As IntPtr
    End Function

    ''' <summary>
    ''' This overload carries no payload, for WM_GETTEXTLENGTH, whose result is the text length.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' The process id comes back through the ByRef argument; the returned thread id is not used.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    ''' <summary>
    ''' Entry point for a spot click. Any exception is logged and swallowed, so the caller never
    ''' sees a failure.
    ''' </summary>
    Public Sub HandleReceivedSpotClick(callsign As String)
        Dim normalizedCallsign As String = NormalizeCallsign(callsign)
        ' A call made only of stripped characters, such as " -- ", normalizes to empty, and the
        ' click is ignored.
        If String.IsNullOrWhiteSpace(normalizedCallsign) Then
            Return
        End If

        Try
            Dim selectedWindow As IntPtr = FindN1MMWindow()

            If selectedWindow = IntPtr.Zero Then
                WriteDebug($"N1MMBridge: N1MM target window not found for callsign '{normalizedCallsign}'", LogLevel.Warn)
                Return
            End If

            ' False covers both a missing edit child and a read-back mismatch; either case takes
            ' the helper fallback.
            If Not SetCallsignIntoN1MM(selectedWindow, normalizedCallsign) Then
                WriteDebug($"N1MMBridge: no editable callsign control found, falling back to SendKeys for '{normalizedCallsign}'", LogLevel.Warn)
                helper.SendCallToN1MM(normalizedCallsign)
            Else
                WriteDebug($"N1MMBridge: callsign '{normalizedCallsign}' injected into N1MM", LogLevel.Info)
                ' The persistence check is scheduled only after a direct write has been confirmed.
                SchedulePersistVerification(selectedWindow, normalizedCallsign)
            End If
        Catch ex As Exception
            WriteDebug($"N1MMBridge: HandleReceivedSpotClick failed. ex={ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks the calling thread and polls the foreground window every 100 ms until it is a visible
    ''' logger window with a WinForms edit child. The timeout has a floor of 500 ms, so timeoutMs
    ''' 200 still waits 500 ms. Returns Nothing on timeout.
    ''' </summary>
    Public Function CaptureForegroundSelection(timeoutMs As Integer) As N1MMWindowSelection
        Dim effectiveTimeout As Integer = Math.Max(500, timeoutMs)
        Dim sw As Stopwatch = Stopwatch.StartNew()

        While sw.ElapsedMilliseconds < effectiveTimeout
            Dim selection As N1MMWindowSelection = TryCreateSelectionFromWindow(GetForegroundWindow())

            If selection IsNot Nothing Then
                WriteDebug($"N1MMBridge: captured foreground N1MM window signature='{selection.WindowSignature}' title='{selection.WindowTitle}'", LogLevel.Info)
                Return selection
            End If

            Threading.Thread.Sleep(100)
        End While

        WriteDebug("N1MMBridge: CaptureForegroundSelection timed out without a valid N1MM entry window", LogLevel.Warn)
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries three sources in order. A handle found by enumeration is stored back into
    ''' Form1.SpotClickToN1MMWindowHandle, so later clicks skip enumeration while that handle passes
    ''' GetCachedTargetWindow.
    ''' </summary>
    Private Function FindN1MMWindow() As IntPtr
        Dim cachedWindow As IntPtr = GetCachedTargetWindow()
        If cachedWindow <> IntPtr.Zero Then
            Return cachedWindow
        End If

        Dim candidates As List(Of N1MMWindowCandidate) = FindTopLevelWindows()
        If candidates.Count = 0 Then
            Return IntPtr.Zero
        End If

        Dim configuredWindow As IntPtr = FindConfiguredWindow(candidates)
        If configuredWindow <> IntPtr.Zero Then
            Form1.SpotClickToN1MMWindowHandle = configuredWindow
            Return configuredWindow
        End If

        Dim bestCandidate As N1MMWindowCandidate = SelectBestEntryCandidate(candidates)
        If bestCandidate IsNot Nothing Then
            WriteDebug($"N1MMBridge: using best detected N1MM candidate '{bestCandidate.Title}'", LogLevel.DebugLevel)
            Form1.SpotClickToN1MMWindowHandle = bestCandidate.Handle
            Return bestCandidate.Handle
        End If

        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Scores each candidate that has an edit child: edit-class match 120, window-class match 90,
    ''' stable signature match 20, "VFO" in the title 5, plus the title preference score. For
    ''' example, matching both classes with the title "Log Entry" gives 120+90+55 = 265. A title
    ''' bonus alone can push the score above zero, so a window can be returned even when nothing has
    ''' been configured.
    ''' </summary>
    Private Function FindConfiguredWindow(candidates As List(Of N1MMWindowCandidate)) As IntPtr
        Dim configuredSignature As String = If(Form1.SpotClickToN1MMWindowSignature, String.Empty).Trim()
        Dim configuredClass As String = If(Form1.SpotClickToN1MMWindowClass, String.Empty).Trim()
        Dim configuredEditClass As String = If(Form1.SpotClickToN1MMEditClass, String.Empty).Trim()
        ' An unstable stored signature adds nothing to any score and is only reported in the log
        ' when no match is found.
        Dim hasStableSignature As Boolean = IsStableWindowSignature(configuredSignature)
        Dim bestMatch As N1MMWindowCandidate = Nothing
        Dim bestScore As Integer = Integer.MinValue

        For Each candidate As N1MMWindowCandidate In candidates
            ' A window without an edit child cannot receive the callsign, so it is never a match.
            If candidate.EditHandle = IntPtr.Zero Then
                Continue For
            End If

            Dim score As Integer = 0

            If hasStableSignature AndAlso String.Equals(candidate.Signature, configuredSignature, StringComparison.OrdinalIgnoreCase) Then
                score += 20
            End If

            If Not String.IsNullOrWhiteSpace(configuredClass) AndAlso String.Equals(candidate.WindowClassName, configuredClass, StringComparison.OrdinalIgnoreCase) Then
                score += 90
            End If

            If Not String.IsNullOrWhiteSpace(configuredEditClass) AndAlso String.Equals(candidate.EditClassName, configuredEditClass, StringComparison.OrdinalIgnoreCase) Then
                score += 120
            End If

            If candidate.Title.IndexOf("VFO", StringComparison.OrdinalIgnoreCase) >= 0 Then
                score += 5
            End If

            score += GetTitlePreferenceScore(candidate.Title)

            ' The comparison is strict, so on a tie the first window in enumeration order wins.
            If score > bestScore Then
                bestScore = score
                bestMatch = candidate
            End If
        Next

        ' A best score of zero or below, for example a lone "Check" window with no configured
        ' match (-20), is not accepted.
        If bestMatch IsNot Nothing AndAlso bestScore > 0 Then
            WriteDebug($"N1MMBridge: matched configured target '{bestMatch.Title}' score={bestScore}", LogLevel.Info)
            Return bestMatch.Handle
        End If

        If Not String.IsNullOrWhiteSpace(configuredSignature) AndAlso Not hasStableSignature Then
            WriteDebug($"N1MMBridge: ignoring unstable configured signature '{configuredSignature}'", LogLevel.Warn)
        End If

        Return IntPtr.Zero

    End Function

    ''' <summary>
    ''' The callback always returns True, so every top-level window is tested. EnumWindows is
    ''' synchronous, so the captured list is complete when it returns.
    ''' </summary>
    Private Function FindTopLevelWindows() As List(Of N1MMWindowCandidate)
        Dim windows As New List(Of N1MMWindowCandidate)()

        EnumWindows(
            Function(hWnd As IntPtr, lParam As IntPtr) As Boolean
                Dim candidate As N1MMWindowCandidate = TryCreateCandidate(hWnd)
                If candidate IsNot Nothing Then
                    windows.Add(candidate)
                End If

                Return True
            End Function, IntPtr.Zero)

        Return windows
    End Function

    ''' <summary>
    ''' Stricter than TryCreateCandidate: a window whose title matches but which has no edit child
    ''' yields Nothing here.
    ''' </summary>
    Private Function TryCreateSelectionFromWindow(hWnd As IntPtr) As N1MMWindowSelection
        Dim candidate As N1MMWindowCandidate = TryCreateCandidate(hWnd)

        If candidate Is Nothing OrElse candidate.EditHandle = IntPtr.Zero Then
            Return Nothing
        End If

        Return New N1MMWindowSelection() With {
            .WindowHandle = candidate.Handle,
            .WindowTitle = candidate.Title,
            .WindowSignature = candidate.Signature,
            .WindowClassName = candidate.WindowClassName,
            .EditHandle = candidate.EditHandle,
            .EditClassName = candidate.EditClassName
        }
    End Function

    ''' <summary>
    ''' The filters run in order: cheap visibility check, process-name lookup, title exclusion, then
    ''' enumeration of child windows.
    ''' </summary>
    Private Function TryCreateCandidate(hWnd As IntPtr) As N1MMWindowCandidate
        If hWnd = IntPtr.Zero OrElse Not IsWindowVisible(hWnd) Then
            Return Nothing
        End If

        If Not IsN1MMProcessWindow(hWnd) Then
            Return Nothing
        End If

        Dim title As String = GetWindowTitle(hWnd)
        If IsExcludedWindowTitle(title) Then
            Return Nothing
        End If

        Dim windowClassName As String = GetWindowClassName(hWnd)
        Dim editHandle As IntPtr = FindFirstEditChild(hWnd, Nothing)
        Dim editClassName As String = If(editHandle <> IntPtr.Zero, GetWindowClassName(editHandle), String.Empty)

        ' A window with a title but no edit child is still returned; the scorers then skip it
        ' because its EditHandle is Zero.
        If String.IsNullOrWhiteSpace(title) AndAlso editHandle = IntPtr.Zero Then
            Return Nothing
        End If

        Return New N1MMWindowCandidate() With {
            .Handle = hWnd,
            .Title = title,
            .Signature = BuildWindowSignature(title),
            .WindowClassName = windowClassName,
            .EditHandle = editHandle,
            .EditClassName = editClassName
        }
    End Function

    ''' <summary>
    ''' Substring tests, case-insensitive. An empty title is never excluded here; TryCreateCandidate
    ''' rejects it later only if it also has no edit child.
    ''' </summary>
    Private Function IsExcludedWindowTitle(title As String) As Boolean
        If String.IsNullOrWhiteSpace(title) Then
            Return False
        End If

        If title.IndexOf("Telnet", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If title.IndexOf("General Logging", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        If title.IndexOf(".s3db", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The bonuses add up. "Log Entry" matches both "Entry" (+30) and "Log Entry" (+25) for 55,
    ''' "QSO Entry" also gives 55, "Contact Mode Entry" gives 80, and "Entry Check" gives 10.
    ''' </summary>
    Private Function GetTitlePreferenceScore(title As String) As Integer
        If String.IsNullOrWhiteSpace(title) Then
            Return 0
        End If

        Dim score As Integer = 0

        If title.IndexOf("Contact Mode", StringComparison.OrdinalIgnoreCase) >= 0 Then
            score += 50
        End If

        If title.IndexOf("Entry", StringComparison.OrdinalIgnoreCase) >= 0 Then
            score += 30
        End If

        If title.IndexOf("Log Entry", StringComparison.OrdinalIgnoreCase) >= 0 Then
            score += 25
        End If

        If title.IndexOf("QSO Entry", StringComparison.OrdinalIgnoreCase) >= 0 Then
            score += 25
        End If

        If title.IndexOf("Check", StringComparison.OrdinalIgnoreCase) >= 0 Then
            score -= 20
        End If

        If title.IndexOf("General Logging", StringComparison.OrdinalIgnoreCase) >= 0 Then
            score -= 100
        End If

        Return score
    End Function

    ''' <summary>
    ''' A signature counts as stable only if it is non-blank, has no "FLEX" or "Slice", and has no
    ''' whole-word mode token. "VFO A 14025 CW" is unstable because of CW; "VFO A" is stable. The \b
    ''' boundaries keep words such as "AMP" from matching AM.
    ''' </summary>
    Private Function IsStableWindowSignature(signature As String) As Boolean
        If String.IsNullOrWhiteSpace(signature) Then
            Return False
        End If

        If signature.IndexOf("FLEX", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return False
        End If

        If signature.IndexOf("Slice", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return False
        End If

        If Regex.IsMatch(signature, "\b(USB|LSB|CW|RTTY|AM|FM|DIGI)\b", RegexOptions.IgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the same title scoring as FindConfiguredWindow but with no configured bonuses and no
    ''' minimum. Because bestScore starts at Integer.MinValue, any candidate with an edit child is
    ''' returned, even one with a negative score.
    ''' </summary>
    Private Function SelectBestEntryCandidate(candidates As IEnumerable(Of N1MMWindowCandidate)) As N1MMWindowCandidate
        Dim bestCandidate As N1MMWindowCandidate = Nothing
        Dim bestScore As Integer = Integer.MinValue

        For Each candidate As N1MMWindowCandidate In candidates
            If candidate Is Nothing OrElse candidate.EditHandle = IntPtr.Zero Then
                Continue For
            End If

            Dim score As Integer = GetTitlePreferenceScore(candidate.Title)

            If candidate.Title.IndexOf("VFO", StringComparison.OrdinalIgnoreCase) >= 0 Then
                score += 5
            End If

            If score > bestScore Then
                bestScore = score
                bestCandidate = candidate
            End If
        Next

        Return bestCandidate
    End Function

    ''' <summary>
    ''' Drops the cached handle, clearing Form1's copy, when the window is destroyed, hidden or has
    ''' no WinForms edit child. A missing preferred edit class alone does not invalidate it, because
    ''' FindFirstEditChild falls back to any edit child.
    ''' </summary>
    Private Function GetCachedTargetWindow() As IntPtr
        Dim cachedWindow As IntPtr = Form1.SpotClickToN1MMWindowHandle
        If cachedWindow = IntPtr.Zero Then
            Return IntPtr.Zero
        End If

        If Not IsWindow(cachedWindow) OrElse Not IsWindowVisible(cachedWindow) Then
            Form1.SpotClickToN1MMWindowHandle = IntPtr.Zero
            Return IntPtr.Zero
        End If

        Dim preferredEditClass As String = If(Form1.SpotClickToN1MMEditClass, String.Empty).Trim()
        If FindFirstEditChild(cachedWindow, preferredEditClass) = IntPtr.Zero Then
            Form1.SpotClickToN1MMWindowHandle = IntPtr.Zero
            Return IntPtr.Zero
        End If

        Return cachedWindow
    End Function

    ''' <summary>
    ''' The box is emptied and then set, and the read-back is compared without trimming and without
    ''' regard to case.
    ''' </summary>
    Private Function SetCallsignIntoN1MM(n1mmWindow As IntPtr, callsign As String) As Boolean
        Dim preferredEditClass As String = If(Form1.SpotClickToN1MMEditClass, String.Empty).Trim()
        Dim editHandle As IntPtr = FindFirstEditChild(n1mmWindow, preferredEditClass)

        If editHandle = IntPtr.Zero Then
            Return False
        End If

        ' The return value is ignored, so the text is still written if the focus change is
        ' refused.
        SetForegroundWindow(n1mmWindow)
        SendMessage(editHandle, WM_SETTEXT, IntPtr.Zero, String.Empty)
        SendMessage(editHandle, WM_SETTEXT, IntPtr.Zero, callsign)

        Dim updatedText As String = GetWindowTextValue(editHandle)

        If String.Equals(updatedText, callsign, StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            WriteDebug($"N1MMBridge: WM_SETTEXT verification mismatch. expected='{callsign}' actual='{updatedText}'", LogLevel.Warn)
            Return False
        End If
    End Function

    ''' <summary>
    ''' latestPersistCallsign is set before the task starts, so a check still running for an older
    ''' click sees the newer call and stops. The preferred edit class is captured now rather than
    ''' reread in each round.
    ''' </summary>
    Private Sub SchedulePersistVerification(n1mmWindow As IntPtr, callsign As String)
        Dim preferredEditClass As String = If(Form1.SpotClickToN1MMEditClass, String.Empty).Trim()
        latestPersistCallsign = callsign
        Task.Run(Sub() VerifyCallsignPersists(n1mmWindow, callsign, preferredEditClass, PersistVerifyAttempts))
    End Sub

    ''' <summary>
    ''' Runs on the thread pool and recurses with attemptsLeft - 1. Starting from 4: each round
    ''' sleeps, then ends if the box holds the call, holds other text, or a newer click exists.
    ''' Otherwise it rewrites the box; if the rewrite also fails, the round at 1 calls the helper
    ''' fallback instead of recursing.
    ''' </summary>
    Private Sub VerifyCallsignPersists(n1mmWindow As IntPtr, callsign As String, preferredEditClass As String, attemptsLeft As Integer)
        If n1mmWindow = IntPtr.Zero OrElse attemptsLeft <= 0 Then
            Return
        End If

        Try
            Threading.Thread.Sleep(PersistVerifyDelayMs)

            Dim editHandle As IntPtr = FindFirstEditChild(n1mmWindow, preferredEditClass)
            If editHandle = IntPtr.Zero Then
                WriteDebug("N1MMBridge: persistence check could not find N1MM edit control", LogLevel.Warn)
                Return
            End If

            ' Trimmed here, unlike the read-back in SetCallsignIntoN1MM, so padding around a
            ' matching call still counts as persisted.
            Dim currentText As String = GetWindowTextValue(editHandle).Trim()
            If String.Equals(currentText, callsign, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            ' Only a cleared box is restored, and only for the most recent call; a different call
            ' in the box or a newer click ends this check.
            If currentText.Length > 0 OrElse Not String.Equals(latestPersistCallsign, callsign, StringComparison.Ordinal) Then
                Return
            End If

            WriteDebug($"N1MMBridge: callsign did not persist. expected='{callsign}' actual='{currentText}' attemptsLeft={attemptsLeft}", LogLevel.Warn)
            SetForegroundWindow(n1mmWindow)
            SendMessage(editHandle, WM_SETTEXT, IntPtr.Zero, String.Empty)
            SendMessage(editHandle, WM_SETTEXT, IntPtr.Zero, callsign)
            currentText = GetWindowTextValue(editHandle).Trim()

            If String.Equals(currentText, callsign, StringComparison.OrdinalIgnoreCase) Then
                WriteDebug($"N1MMBridge: callsign '{callsign}' restored after persistence check", LogLevel.Info)
                Return
            End If

            ' Only the last round uses the fallback; earlier rounds retry after another delay.
            If attemptsLeft = 1 Then
                WriteDebug($"N1MMBridge: persistence restore via WM_SETTEXT failed for '{callsign}', falling back to SendKeys", LogLevel.Warn)
                helper.SendCallToN1MM(callsign)
                Return
            End If

            VerifyCallsignPersists(n1mmWindow, callsign, preferredEditClass, attemptsLeft - 1)
        Catch ex As Exception
            WriteDebug($"N1MMBridge: VerifyCallsignPersists failed. ex={ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first descendant whose class equals preferredEditClass, stopping at once.
    ''' Failing that, it returns the first WinForms edit control met in enumeration order, or Zero
    ''' if there is none. A blank or Nothing preferred class always yields that first edit control.
    ''' </summary>
    Private Function FindFirstEditChild(parentHandle As IntPtr, preferredEditClass As String) As IntPtr
        Dim foundHandle As IntPtr = IntPtr.Zero
        Dim fallbackHandle As IntPtr = IntPtr.Zero

        EnumChildWindows(
            parentHandle,
            Function(hWnd As IntPtr, lParam As IntPtr) As Boolean
                Dim className As String = GetWindowClassName(hWnd)

                If String.IsNullOrWhiteSpace(className) Then
                    Return True
                End If

                ' Only treat .NET WindowsForms edit controls as callsign entry boxes.
                If Not className.StartsWith(EditClassPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If

                ' The fallback is recorded only once, so later edit controls never replace the
                ' first one found.
                If Not String.IsNullOrWhiteSpace(preferredEditClass) AndAlso
                   String.Equals(className, preferredEditClass, StringComparison.OrdinalIgnoreCase) Then
                    foundHandle = hWnd
                    Return False
                End If

                If fallbackHandle = IntPtr.Zero Then
                    fallbackHandle = hWnd
                End If

                Return True
            End Function, IntPtr.Zero)

        If foundHandle <> IntPtr.Zero Then
            Return foundHandle
        End If

        Return fallbackHandle
    End Function

    ''' <summary>
    ''' Maps the window to its owning process and compares the process name. Any exception, such as
    ''' the process having exited, yields False instead of propagating.
    ''' </summary>
    Private Function IsN1MMProcessWindow(hWnd As IntPtr) As Boolean
        Dim processId As Integer
        Try
            GetWindowThreadProcessId(hWnd, processId)

            If processId <= 0 Then
                Return False
            End If

            Return String.Equals(Process.GetProcessById(processId).ProcessName, "N1MMLogger.net", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whitespace runs are first collapsed to one space. With "VFO " present the result runs from
    ''' there to the end: "Entry  VFO A 14025" gives "VFO A 14025". Otherwise the text after the
    ''' first " - " is kept: "Log - Main" gives "Main". If neither applies, digits, periods and
    ''' commas are removed: "Entry 14.025" gives "Entry".
    ''' </summary>
    Private Function BuildWindowSignature(title As String) As String
        If String.IsNullOrWhiteSpace(title) Then
            Return String.Empty
        End If

        Dim signature As String = Regex.Replace(title, "\s+", " ").Trim()
        Dim vfoIndex As Integer = signature.IndexOf("VFO ", StringComparison.OrdinalIgnoreCase)

        If vfoIndex >= 0 Then
            Return signature.Substring(vfoIndex).Trim()
        End If

        Dim separatorIndex As Integer = signature.IndexOf(" - ", StringComparison.OrdinalIgnoreCase)

        ' The length test makes sure something follows the separator before Substring is taken.
        If separatorIndex >= 0 AndAlso separatorIndex + 3 < signature.Length Then
            Return signature.Substring(separatorIndex + 3).Trim()
        End If

        signature = Regex.Replace(signature, "[0-9\.,]+", String.Empty)
        signature = Regex.Replace(signature, "\s+", " ").Trim()

        Return signature
    End Function

    ''' <summary>
    ''' Titles longer than the 512-character buffer are truncated; a zero result, meaning no title
    ''' or an error, gives an empty string.
    ''' </summary>
    Private Function GetWindowTitle(hWnd As IntPtr) As String
        Dim title As New StringBuilder(512)

        If GetWindowText(hWnd, title, title.Capacity) <= 0 Then
            Return String.Empty
        End If

        Return title.ToString()
    End Function

    Private Function GetWindowClassName(hWnd As IntPtr) As String
        Dim className As New StringBuilder(256)

        If GetClassName(hWnd, className, className.Capacity) <= 0 Then
            Return String.Empty
        End If

        Return className.ToString()
    End Function

    ''' <summary>
    ''' Asks for the text length first and sizes the buffer to length + 1 for the terminating null.
    ''' The capacity is passed as wParam so the control copies no more than the buffer holds.
    ''' </summary>
    Private Function GetWindowTextValue(hWnd As IntPtr) As String
        Dim length As Integer = CInt(SendMessage(hWnd, WM_GETTEXTLENGTH, IntPtr.Zero, IntPtr.Zero))

        If length <= 0 Then
            Return String.Empty
        End If

        Dim text As New StringBuilder(length + 1)
        SendMessage(hWnd, WM_GETTEXT, CType(text.Capacity, IntPtr), text)

        Return text.ToString()
    End Function

    ''' <summary>
    ''' Trims, upper-cases, then keeps only letters, digits and '/': " dl1abc/p " becomes "DL1ABC/P"
    ''' and "K1-ABC" becomes "K1ABC". Char.IsLetterOrDigit also accepts non-ASCII letters and
    ''' digits.
    ''' </summary>
    Private Function NormalizeCallsign(callsign As String) As String
        If String.IsNullOrWhiteSpace(callsign) Then
            Return String.Empty
        End If

        Dim sanitized As New StringBuilder(callsign.Length)
        Dim trimmed As String = callsign.Trim().ToUpperInvariant()

        For Each ch As Char In trimmed
            If Char.IsLetterOrDigit(ch) OrElse ch = "/"c Then
                sanitized.Append(ch)
            End If
        Next

        Return sanitized.ToString()
    End Function

    ''' <summary>
    ''' Public snapshot of a chosen window, returned by CaptureForegroundSelection, with the same
    ''' values as the private candidate type.
    ''' </summary>
    Public NotInheritable Class N1MMWindowSelection
        Public Property WindowHandle As IntPtr
        Public Property WindowTitle As String
        Public Property WindowSignature As String
        Public Property WindowClassName As String
        Public Property EditHandle As IntPtr
        Public Property EditClassName As String
    End Class

    ''' <summary>
    ''' One enumerated top-level window. EditHandle is Zero when the window had a title but no
    ''' WinForms edit child.
    ''' </summary>
    Private NotInheritable Class N1MMWindowCandidate
        Public Property Handle As IntPtr
        Public Property Title As String
        Public Property Signature As String
        Public Property WindowClassName As String
        Public Property EditHandle As IntPtr
        Public Property EditClassName As String
    End Class
End Module
