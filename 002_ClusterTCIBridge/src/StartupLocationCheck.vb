' Warns when the program runs from a OneDrive or Google Drive location. ShowWarning first compares
' the stored dismissal version with the product version, then calls DetectCloudLocation, and only
' when a provider is found builds a modal dialog. DetectCloudLocation gathers OneDrive roots from
' environment variables and passes them to ClassifyCloudPath. If the path gives no match, it
' retries with the local drive's volume label. ClassifyCloudPath reads no environment state, so
' any path, root list and label can be fed to it directly.
Imports System.Collections.Generic
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Detects whether the application runs from a cloud-synced folder (OneDrive, Google Drive)
''' and shows a one-time warning at startup. The dismissal is stored in the INI file along
''' with the version, so the warning reappears after each update until the user acknowledges
''' it for the current version.
''' </summary>
Public NotInheritable Class StartupLocationCheck

    ''' <summary>
    ''' Only shared members exist, so no instances are created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns "OneDrive" or "Google Drive" when the application directory is most likely
    ''' inside a synchronized cloud folder, otherwise an empty string.
    ''' </summary>
    Public Shared Function DetectCloudLocation(applicationDirectory As String) As String

        ' Unset or blank variables are skipped, so the list may be empty.
        Dim oneDriveRoots As New List(Of String)
        For Each variable As String In {"OneDrive", "OneDriveConsumer", "OneDriveCommercial"}
            Dim root As String = Environment.GetEnvironmentVariable(variable)
            If Not String.IsNullOrWhiteSpace(root) Then oneDriveRoots.Add(root)
        Next

        ' The first pass uses no label, so a match on the path decides without querying the drive.
        Dim result As String = ClassifyCloudPath(applicationDirectory, oneDriveRoots, Nothing)
        If result <> "" Then Return result

        ' Google Drive Desktop exposes a virtual drive identified only by its volume label.
        Try
            Dim root As String = Path.GetPathRoot(applicationDirectory)
            ' Network-share roots are skipped, so only drive-letter roots reach the volume-label
            ' check.
            If Not String.IsNullOrEmpty(root) AndAlso Not root.StartsWith("\\", StringComparison.Ordinal) Then
                Dim drive As New DriveInfo(root)
                ' Other drive types fall through to "". Any exception reading the drive is
                ' swallowed and treated as no detection, so startup continues.
                If drive.DriveType = DriveType.Fixed OrElse drive.DriveType = DriveType.Removable Then
                    Return ClassifyCloudPath(applicationDirectory, oneDriveRoots, drive.VolumeLabel)
                End If
            End If
        Catch
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Pure heuristic used by the warning. The drive label is only
    ''' consulted when no explicit cloud folder name appears in the application path.
    ''' </summary>
    Public Shared Function ClassifyCloudPath(applicationDirectory As String, oneDriveRoots As IEnumerable(Of String), volumeLabel As String) As String

        ' A blank directory is never classified.
        If String.IsNullOrWhiteSpace(applicationDirectory) Then Return ""
        ' Normalises separators and trailing slashes, so "C:/Users/x/OneDrive/" compares equal to
        ' root "C:\Users\x\OneDrive\".
        Dim directory As String = applicationDirectory.Replace("/"c, "\"c).TrimEnd("\"c)

        If oneDriveRoots IsNot Nothing Then
            For Each root As String In oneDriveRoots
                If String.IsNullOrWhiteSpace(root) Then Continue For
                Dim oneDrivePath As String = root.Replace("/"c, "\"c).TrimEnd("\"c)
                ' Requires equality or the root plus a separator, so "C:\Users\x\OneDriveBackup"
                ' does not match root "C:\Users\x\OneDrive".
                If String.Equals(directory, oneDrivePath, StringComparison.OrdinalIgnoreCase) OrElse
                    directory.StartsWith(oneDrivePath & "\", StringComparison.OrdinalIgnoreCase) Then
                    Return "OneDrive"
                End If
            Next
        End If

        ' Name matching catches cloud folders when the environment variables are absent. Segments
        ' are tested from the drive root outward, and the first match decides.
        Dim segments() As String = directory.Split("\"c)

        For Each segment As String In segments
            If String.Equals(segment, "OneDrive", StringComparison.OrdinalIgnoreCase) OrElse
                segment.StartsWith("OneDrive - ", StringComparison.OrdinalIgnoreCase) Then Return "OneDrive"
            If IsGoogleDriveName(segment) Then Return "Google Drive"
        Next

        ' The label is checked last; Nothing or blank yields False.
        If IsGoogleDriveName(volumeLabel) Then Return "Google Drive"
        Return ""

    End Function

    ''' <summary>
    ''' Accepts the bare names and the "Google Drive (" and "Google Drive - " prefixed variants,
    ''' ignoring case.
    ''' </summary>
    Private Shared Function IsGoogleDriveName(value As String) As Boolean

        If String.IsNullOrWhiteSpace(value) Then Return False
        Return String.Equals(value, "Google Drive", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(value, "GoogleDrive", StringComparison.OrdinalIgnoreCase) OrElse
            value.StartsWith("Google Drive (", StringComparison.OrdinalIgnoreCase) OrElse
            value.StartsWith("Google Drive - ", StringComparison.OrdinalIgnoreCase)

    End Function

    Public Shared Sub ShowWarning(owner As IWin32Window, applicationDirectory As String, iniPath As String)

        ' The version check comes before detection, so a dismissed warning costs no drive query.
        Dim version As String = Application.ProductVersion
        If INI_ReadValueFromFile("General", "CloudFolderWarningDismissedVersion", "", iniPath) = version Then Return

        Dim location As String = DetectCloudLocation(applicationDirectory)
        If location = "" Then Return

        Using dialog As New Form
            dialog.Text = "Cluster-TCI-Bridge - Cloud folder warning"
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterScreen
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.AutoScaleMode = AutoScaleMode.Font
            dialog.Font = SystemFonts.MessageBoxFont
            dialog.AutoSize = True
            dialog.AutoSizeMode = AutoSizeMode.GrowAndShrink
            ' Width 592 equals the 560 column plus 16 px padding on each side; AutoSize then grows
            ' the height to fit.
            dialog.ClientSize = New Size(592, 1)

            Dim layout As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 3, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Dock = DockStyle.Fill, .Padding = New Padding(16)}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 560.0F))
            For row As Integer = 0 To 2
                layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Next

            ' MaximumSize width 560 with height 0 makes the label wrap within the column and grow
            ' downward.
            Dim messageLabel As New Label With {.AutoSize = True, .MaximumSize = New Size(560, 0),
                .Text = "Cluster-TCI-Bridge appears to be running from a " & location & " folder or drive." & Environment.NewLine & Environment.NewLine &
                "Cloud synchronization may interfere with file access and cause the application to become unstable or stop responding." & Environment.NewLine & Environment.NewLine &
                "For reliable operation, copy the entire application folder to a local folder that is not synchronized, for example C:\CTB." & Environment.NewLine & Environment.NewLine &
                "Current folder: " & applicationDirectory,
                .Margin = New Padding(0, 0, 0, 16)}

            Dim checkBox As New CheckBox With {.Text = "Don't show this warning again for this version (" & version & ")", .AutoSize = True, .MaximumSize = New Size(560, 0), .Margin = New Padding(0, 0, 0, 16)}

            ' Enter triggers this button through AcceptButton. Closing with the title-bar button
            ' returns Cancel, so the checkbox is then ignored.
            Dim buttonOk As New Button With {.Text = "Continue", .DialogResult = DialogResult.OK, .AutoSize = True, .Anchor = AnchorStyles.Right, .Margin = New Padding(0)}

            layout.Controls.Add(messageLabel, 0, 0)
            layout.Controls.Add(checkBox, 0, 1)
            layout.Controls.Add(buttonOk, 0, 2)

            dialog.Controls.Add(layout)
            dialog.AcceptButton = buttonOk

            ' The dismissal is saved only when both Continue was used and the box was ticked.
            If dialog.ShowDialog(owner) = DialogResult.OK AndAlso checkBox.Checked Then
                INI_WriteValueToFile("General", "CloudFolderWarningDismissedVersion", version, iniPath)
            End If
        End Using

    End Sub

End Class
