' Provides four WinForms helpers and a log importer that share no state with each other.
' FormMenuRenderer takes every menu colour from MenuStripTheme, both through its private colour
' table and through its own background and text overrides. The tooltip form sizes itself to a
' child label and is placed topmost through SetWindowPos. The NumericUpDown column keeps its
' limits in its template cell, which hands them to the editing control each time a cell enters
' edit mode. DXLabImporter fills the shared QsoData tables from an Access QSO table and saves hash
' and table caches for later loads.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>
''' Fills menu items in three solid theme colours: active for checked or pressed items, hover for
''' selected items and the normal back colour otherwise. Text colour is also forced here rather than
''' taken from each item's ForeColor.
''' </summary>
Public Class FormMenuRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New(New FormMenuColorTable())
        ' Square corners, so the flat fills from FillMenuItemBackground are not clipped by the
        ' base renderer's rounded outline.
        Me.RoundedEdges = False
    End Sub

    ''' <summary>
    ''' Replaces the base gradient drawing completely and never calls MyBase, so every item
    ''' background comes from a single rectangle filled in one theme colour.
    ''' </summary>
    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        Dim bounds As New Rectangle(Point.Empty, e.Item.Size)
        Dim fillColor = MenuStripTheme.MenuBackColor
        Dim drawBorder As Boolean = False

        Dim menuItem = TryCast(e.Item, ToolStripMenuItem)
        Dim isChecked As Boolean = False

        ' The colours are compared with ToArgb because Color equality also compares the colour's
        ' name. A colour built with FromArgb and an equal named colour would then count as
        ' different. An item whose BackColor was set to the active colour is treated like a
        ' checked one.
        If menuItem IsNot Nothing Then
            ' Prüfen, ob es als Checked markiert ist ODER der BackColor dem Aktivfarbton entspricht
            isChecked = (menuItem.Checked OrElse menuItem.BackColor.ToArgb() = MenuStripTheme.MenuActiveColor.ToArgb())
        End If

        ' Jetzt entscheidend: visuelle Zustände prüfen
        If isChecked OrElse e.Item.Pressed Then
            ' Checked or pressed wins over hover, so a checked item under the mouse keeps the
            ' active colour instead of turning black.
            fillColor = MenuStripTheme.MenuActiveColor
        ElseIf e.Item.Selected Then
            fillColor = MenuStripTheme.MenuHoverColor
        End If

        ' drawBorder is still False at this point, so this call only fills and never draws the
        ' border rectangle.
        MenuStripTheme.FillMenuItemBackground(e.Graphics, bounds, fillColor, drawBorder)
    End Sub


    ''' <summary>
    ''' Overwriting e.TextColor before the base call makes every item's text use the theme colour,
    ''' whatever its own ForeColor is.
    ''' </summary>
    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        e.TextColor = MenuStripTheme.MenuTextColor
        MyBase.OnRenderItemText(e)
    End Sub

    ''' <summary>
    ''' Returns the same theme colour for the begin, middle and end of each gradient, so any
    ''' gradient the base renderer still paints comes out flat. Separators and menu borders use the
    ''' border colour.
    ''' </summary>
    Private NotInheritable Class FormMenuColorTable
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return MenuStripTheme.MenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return MenuStripTheme.MenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return MenuStripTheme.MenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return MenuStripTheme.MenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return MenuStripTheme.MenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return MenuStripTheme.MenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return MenuStripTheme.MenuHoverColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return MenuStripTheme.MenuHoverColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return MenuStripTheme.MenuHoverColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return MenuStripTheme.MenuActiveColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
            Get
                Return MenuStripTheme.MenuActiveColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return MenuStripTheme.MenuActiveColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return MenuStripTheme.MenuBorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return MenuStripTheme.MenuBorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return MenuStripTheme.MenuBorderColor
            End Get
        End Property
    End Class
End Class
''' <summary>
''' Central palette for the menu renderer and for callers that style a MenuStrip directly. Each
''' property builds a new Color value on every read.
''' </summary>
Public Module MenuStripTheme

    Public ReadOnly Property MenuBackColor As Color
        Get
            Return Color.FromArgb(50, 65, 75)
        End Get
    End Property

    Public ReadOnly Property MenuHoverColor As Color
        Get
            Return Color.Black
        End Get
    End Property

    Public ReadOnly Property MenuActiveColor As Color
        Get
            Return Color.FromArgb(62, 129, 197)
        End Get
    End Property
    Public ReadOnly Property MenuBorderColor As Color
        Get
            Return Color.FromArgb(0, 63, 127)
        End Get
    End Property

    Public ReadOnly Property MenuTextColor As Color
        Get
            Return Color.FromArgb(223, 223, 223)
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when menuStrip is Nothing. Only the strip's own BackColor and ForeColor are
    ''' set; how items are drawn is left to the renderer.
    ''' </summary>
    Public Sub ApplyMenuStripBaseStyle(menuStrip As MenuStrip)
        If menuStrip IsNot Nothing Then
            menuStrip.BackColor = MenuBackColor
            menuStrip.ForeColor = MenuTextColor
        End If
    End Sub

    ''' <summary>
    ''' A null Graphics is ignored. The brush and pen are disposed right after use, so nothing is
    ''' kept between calls.
    ''' </summary>
    Public Sub FillMenuItemBackground(graphics As Graphics, bounds As Rectangle, fillColor As Color, drawBorder As Boolean)
        If graphics Is Nothing Then Return

        Using brush As New SolidBrush(fillColor)
            graphics.FillRectangle(brush, bounds)
        End Using

        ' GDI+ DrawRectangle covers Width+1 by Height+1 pixels, so the rectangle is shrunk by one
        ' to keep the border inside bounds. Example: bounds 100x20 gives a 99x19 outline that ends
        ' on pixel 99. The size check keeps the shrunk rectangle at least 1x1.
        If drawBorder AndAlso bounds.Width > 1 AndAlso bounds.Height > 1 Then
            Dim borderRect As Rectangle = bounds
            borderRect.Width -= 1
            borderRect.Height -= 1

            Using pen As New Pen(MenuBorderColor)
                graphics.DrawRectangle(pen, borderRect)
            End Using
        End If
    End Sub


End Module






''' <summary>
''' Borderless, semi-transparent window used as a tooltip. ShowTooltip sets the text, sizes the form
''' from the label and puts it topmost without taking focus; HideTooltip clears the text and hides
''' it.
''' </summary>
Public Class CustomTooltipForm
    Inherits Form

    Private labelText As Label
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function
    Private Const SWP_NOACTIVATE As UInteger = &H10
    Private Const SWP_SHOWWINDOW As UInteger = &H40
    ''' <summary>
    ''' A handle value of -1 passed as hWndInsertAfter to SetWindowPos places the window above all
    ''' non-topmost windows.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    ''' <summary>
    ''' StartPosition Manual lets the position passed to SetWindowPos stand instead of a position
    ''' chosen by WinForms.
    ''' </summary>
    Public Sub New()
        ' Set the form's style and appearance
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Color.FromArgb(25, 35, 45)
        Me.Opacity = 0.9 ' Adjust the transparency (0.0 = fully transparent, 1.0 = opaque)
        Me.ShowInTaskbar = False ' Hide from the taskbar
        Me.DoubleBuffered = True ' Enable double buffering to prevent flickering

        ' Create a label to display the text
        labelText = New Label()
        labelText.AutoSize = True
        labelText.BackColor = Color.FromArgb(25, 35, 45)
        labelText.ForeColor = Color.WhiteSmoke
        labelText.Padding = New Padding(5)
        Me.Controls.Add(labelText)
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The two extended-style bits are ORed onto the base window's style. CreateParams is
            ' read when the handle is created, so these bits apply from the first ShowTooltip on.
            cp.ExStyle = cp.ExStyle Or &H80 Or &H8000000
            Return cp
        End Get
    End Property


    ''' <summary>
    ''' location is passed straight to SetWindowPos as the window's top-left corner, so callers must
    ''' supply it in screen coordinates.
    ''' </summary>
    Public Sub ShowTooltip(text As String, location As Point)
        ' Update the label text and resize the form to fit the text
        labelText.Text = ""
        labelText.Text = text
        ' The label is AutoSize with 5 px padding, so PreferredSize is the text size plus 10 px
        ' each way. The form is sized to just wrap it.
        Me.Size = labelText.PreferredSize

        ' Reading Me.Handle creates the window handle if needed. SWP_NOACTIVATE keeps focus in the
        ' caller's window, and SWP_SHOWWINDOW makes it visible at the new size and place in one
        ' step.
        SetWindowPos(Me.Handle, HWND_TOPMOST, location.X, location.Y, Me.Width, Me.Height, SWP_NOACTIVATE Or SWP_SHOWWINDOW)
        labelText.Refresh()
        ' Show the form
        MyBase.Show()
    End Sub

    ''' <summary>
    ''' The text is cleared so the next ShowTooltip starts from an empty label, even if it shows the
    ''' same string.
    ''' </summary>
    Public Sub HideTooltip()
        ' Hide the form
        labelText.Text = ""
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Draws the label's text again directly on the form at 5,5, the same offset as the label's
    ''' padding. The font and brush are created and disposed on every paint.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Draw the tooltip text
        Using textBrush As New SolidBrush(Color.WhiteSmoke)
            Using textFont As New Font("Arial", 8)
                e.Graphics.DrawString(Me.labelText.Text, textFont, textBrush, New PointF(5, 5))
            End Using
        End Using
    End Sub

End Class
''' <summary>
''' Column whose cells are edited with a NumericUpDown. Minimum, Maximum and Increment read and
''' write the column's CellTemplate, so CellTemplate must stay a DataGridViewNumericUpDownCell or
''' the CType casts throw.
''' </summary>
Public Class DataGridViewNumericUpDownColumn
    Inherits DataGridViewColumn
    Sub New()
        MyBase.New(New DataGridViewNumericUpDownCell())
    End Sub
    Public Property Minimum() As Decimal
        Get
            Return CType(Me.CellTemplate, DataGridViewNumericUpDownCell).Minimum
        End Get
        Set(ByVal Value As Decimal)
            CType(Me.CellTemplate, DataGridViewNumericUpDownCell).Minimum = Value
        End Set
    End Property
    Public Property Maximum() As Decimal
        Get
            Return CType(Me.CellTemplate, DataGridViewNumericUpDownCell).Maximum
        End Get
        Set(ByVal Value As Decimal)
            CType(Me.CellTemplate, DataGridViewNumericUpDownCell).Maximum = Value
        End Set
    End Property
    Public Property Increment() As Decimal
        Get
            Return CType(Me.CellTemplate, DataGridViewNumericUpDownCell).Increment
        End Get
        Set(ByVal Value As Decimal)
            CType(Me.CellTemplate, DataGridViewNumericUpDownCell).Increment = Value
        End Set
    End Property
End Class
''' <summary>
''' Holds the limits that each edit session copies into the shared editing control, and declares the
''' value type as Decimal.
''' </summary>
Public Class DataGridViewNumericUpDownCell
    Inherits DataGridViewTextBoxCell

#Region " Constructor "

    ''' <summary>
    ''' Defaults give a 0 to 255 range in steps of 1 until the column or caller sets other limits.
    ''' </summary>
    Sub New()
        Minimum = 0
        Maximum = 255
        Increment = 1
    End Sub

#End Region

#Region " Properties "

    Private _Minimum As Decimal
    Public Property Minimum() As Decimal
        Get
            Return _Minimum
        End Get
        Set(ByVal Value As Decimal)
            _Minimum = Value
        End Set
    End Property

    Private _Maximum As Decimal
    Public Property Maximum() As Decimal
        Get
            Return _Maximum
        End Get
        Set(ByVal Value As Decimal)
            _Maximum = Value
        End Set
    End Property

    Private _Increment As Decimal
    Public Property Increment() As Decimal
        Get
            Return _Increment
        End Get
        Set(ByVal Value As Decimal)
            _Increment = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The grid creates the editing control of EditType before this runs, which is what makes the
    ''' cast below valid. The limits are set before Value so the new value is checked against this
    ''' cell's range and not against the limits left by the previously edited cell.
    ''' </summary>
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim control As NumericUpDownEditingControl = CType(DataGridView.EditingControl, NumericUpDownEditingControl)
        control.Minimum = Minimum
        control.Maximum = Maximum
        control.Increment = Increment
        ' A missing or non-numeric value starts the editor at Minimum. Example: with defaults a
        ' cell holding "abc" opens at 0. A numeric value must lie within Minimum..Maximum, since
        ' NumericUpDown rejects out-of-range values.
        If Me.Value IsNot Nothing AndAlso IsNumeric(Me.Value) Then
            control.Value = Convert.ToDecimal(Me.Value)
        Else
            control.Value = control.Minimum
        End If
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            Return GetType(NumericUpDownEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            Return GetType(Decimal)
        End Get
    End Property

    ''' <summary>
    ''' New rows start at Minimum, 0 with default limits.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            Return Minimum
        End Get
    End Property
End Class

''' <summary>
''' NumericUpDown that the DataGridView hosts as the editing control for
''' DataGridViewNumericUpDownCell. The grid sets its row and grid references, reads its formatted
''' value on commit, and asks it which keys it handles.
''' </summary>
Public Class NumericUpDownEditingControl
    Inherits NumericUpDown
    Implements IDataGridViewEditingControl

#Region " Constructor "

    Sub New()
    End Sub


#End Region

#Region " Events "

    ''' <summary>
    ''' Setting the flag and marking the cell dirty before the base event tells the grid to commit
    ''' the new value when editing ends. EditingControlDataGridView must already be set, which the
    ''' grid does before editing starts.
    ''' </summary>
    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
        valueChangedFlag = True
        Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)
    End Sub

#End Region

#Region " Instance Property "

    Private dataGridViewControl As DataGridView
    ''' <summary>
    ''' Assigned by the grid; the dirty notification in OnValueChanged goes through this reference.
    ''' </summary>
    Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal Value As DataGridView)
            dataGridViewControl = Value
        End Set
    End Property

    Private valueChangedFlag As Boolean = False
    ''' <summary>
    ''' Set by OnValueChanged and reset by the grid after it commits, so the grid can tell whether
    ''' anything needs saving.
    ''' </summary>
    Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueChangedFlag
        End Get
        Set(ByVal Value As Boolean)
            valueChangedFlag = Value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    Private rowIndexNum As Integer
    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal Value As Integer)
            rowIndexNum = Value
        End Set
    End Property
    '
    ' This property indicates whether the editing control needs to be repositioned 
    '  when its value changes. The default value is false.
    '
    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean _
        Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property
    '
    ' Property which controls the formatting on the 
    ' IDataGridViewEditingControl implementation
    '
    Public Property EditingControlFormattedValue() As Object _
        Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' The decimal is turned into text with the current culture, and that text is what the
            ' grid parses back into the cell's Decimal value.
            Return Me.Value.ToString()
        End Get
        Set(ByVal Value As Object)
            ' Only String input is applied, parsed with the current culture; other types are
            ' ignored. A string that is not a number throws FormatException from Decimal.Parse.
            If TypeOf Value Is String Then
                Me.Value = Decimal.Parse(CStr(Value))
            End If
        End Set
    End Property

#End Region

#Region " Instance Methods "

    ' Returns the formatted value of the cell or its clipboard content
    ' formatted for copying to the clipboard.
    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        ' The same text is returned for every context, so clipboard copy and formatting both see
        ' Value.ToString().
        Return Me.Value.ToString()
    End Function
    '
    ' Applies the current DataGridView cellStyle (font, colors)
    '  to the editing control
    Public Sub ApplyCellStyleToEditingControl(ByVal cellStyle As DataGridViewCellStyle) _
        Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl

        ' get the font from the cell'style
        Me.Font = cellStyle.Font

        ' Sets the foreground color of the editing control.
        Me.ForeColor = cellStyle.ForeColor

        ' Sets the background color of the editing control.
        Me.BackColor = cellStyle.BackColor
    End Sub
    '
    ' Determines whether the specified key is a regular input key that the editing 
    ' control should process or a special key that the DataGridView should process.
    Public Function EditingControlWantsInputKey(ByVal keyData As Keys, _
                                                ByVal dataGridViewWantsInputKey As Boolean) _
                                                As Boolean _
        Implements IDataGridViewEditingControl.EditingControlWantsInputKey

        ' Let the NumericUpDown handle the keys listed.
        Select Case keyData And Keys.KeyCode

            ' Keys.KeyCode in the Select masks out modifiers, so Shift+Up or Ctrl+PageDown also
            ' stay with the control for stepping the value.
            Case Keys.Up, Keys.Down, _
                 Keys.End, Keys.Home, Keys.PageDown, _
                 Keys.PageUp

                Return True

        End Select

        ' Any other key goes to whichever side the grid does not claim. Example: Tab with
        ' dataGridViewWantsInputKey True returns False, so the grid moves to the next cell.
        Return Not dataGridViewWantsInputKey
    End Function

    ''' <summary>
    ''' selectAll is ignored, so the text is not selected when editing begins.
    ''' </summary>
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) _
        Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

#End Region

End Class
''' <summary>
''' Reads QSOs from an Access log into the shared QsoData tables. It skips rows whose hash is
''' already known and keeps the hashes and the three worked tables as files under cache-hash next to
''' the executable.
''' </summary>
<Serializable>
Public Class DXLabImporter

    ''' <summary>
    ''' Part of every cache file name, so changing it makes a load use a new set of cache files.
    ''' </summary>
    Private Const ImporterVersion As String = "v2"

    ''' <summary>
    ''' All paths are built from the application base directory when the instance is created, and
    ''' LoadAsync creates the folder if it is missing.
    ''' </summary>
    Private ReadOnly cacheFolder As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    Private ReadOnly knownQsoHashFile As String = System.IO.Path.Combine(cacheFolder, $"knownqsos.dxlab.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = System.IO.Path.Combine(cacheFolder, $"worked.callsigns.dxlab.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = System.IO.Path.Combine(cacheFolder, $"worked.countries.dxlab.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = System.IO.Path.Combine(cacheFolder, $"worked.countriesmodegroup.dxlab.{ImporterVersion}.cache")
    Private ReadOnly ctyCacheMetaFile As String = System.IO.Path.Combine(cacheFolder, $"ctyversion.dxlab.{ImporterVersion}.txt")

    ''' <summary>
    ''' Hashes of QSOs already counted. It lives as long as the instance and is filled from the hash
    ''' file on each load, so rows seen earlier are not added to the tables a second time.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ' Only the collection types written to the cache files may be read back
    Private NotInheritable Class CacheTypeBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Matched against the type name up to its first "[", so generic arguments and assembly
        ''' names play no part in the check.
        ''' </summary>
        Private Shared ReadOnly AllowedTypes As New HashSet(Of String) From {
            "System.String", "System.ValueTuple`2",
            "System.Collections.Generic.Dictionary`2", "System.Collections.Generic.HashSet`1",
            "System.Collections.Generic.KeyValuePair`2", "System.Collections.Generic.GenericEqualityComparer`1",
            "System.Collections.Generic.ObjectEqualityComparer`1"}

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' Example: "System.Collections.Generic.HashSet`1[[System.String, ...]]" becomes
            ' "System.Collections.Generic.HashSet`1", which is in the set. A null typeName becomes
            ' "" and is rejected.
            Dim baseName As String = If(typeName, "").Split("["c)(0)
            If Not AllowedTypes.Contains(baseName) Then
                Throw New System.Runtime.Serialization.SerializationException("Type not allowed in cache: " & typeName)
            End If
            ' Returning Nothing leaves it to BinaryFormatter to resolve the type itself once the
            ' name has passed the check.
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Only the in-memory hash set is emptied. The hash file stays on disk and is read back on the
    ''' next LoadAsync.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' A missing file gives Nothing, which is null for the dictionary types used here. Any read or
    ''' type error is logged, the file is deleted and Nothing is returned, so callers only need to
    ''' check for Nothing.
    ''' </summary>
    Private Function TryDeserializeCache(Of T)(filePath As String) As T
        If Not System.IO.File.Exists(filePath) Then Return Nothing
        Try
            Using stream As New System.IO.FileStream(filePath, System.IO.FileMode.Open)
                Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                bf.Binder = New CacheTypeBinder()
                Return CType(bf.Deserialize(stream), T)
            End Using
        Catch ex As Exception
            ' The delete has its own Try, so a locked file still ends in Nothing and never in an
            ' exception.
            Logger.WriteDebug($"Cache corrupt: {System.IO.Path.GetFileName(filePath)} – will be deleted. ({ex.Message})", LogLevel.Warn)
            Try
                System.IO.File.Delete(filePath)
            Catch
            End Try
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the SHA-1 of the UTF-8 bytes as 40 upper-case hex digits: BitConverter writes
    ''' "AB-CD-…" and the dashes are removed. The same input always yields the same key, which lets
    ''' hashes be compared across runs.
    ''' </summary>
    Private Function ComputeHash(input As String) As String
        Using sha1 As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
            Return BitConverter.ToString(sha1.ComputeHash(bytes)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Returns once the background work has finished or failed. QsoData.LoadFinished is True only
    ''' after the tables are filled and all caches are written.
    ''' </summary>
    Public Async Function LoadAsync(mdbFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        QsoData.LoadFinished = False
        ' The shared tables are reset before the path is checked, so a missing file leaves QsoData
        ' empty with LoadFinished False.
        QsoData.ClearAll()

        If Not System.IO.File.Exists(mdbFilePath) Then
            Logger.WriteDebug("DXLabImporter: File not found: " & mdbFilePath, LogLevel.Warn)
            Return
        End If

        If Not System.IO.Directory.Exists(cacheFolder) Then
            System.IO.Directory.CreateDirectory(cacheFolder)
            Logger.WriteDebug("DXLabImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
        End If

        ' Read on the calling thread and captured by the lambda, so the background task does not
        ' touch Form1 itself.
        Dim ctyMgr = Form1.CTYManager
        Await Task.Run(Sub()
                           Try
                               Logger.WriteDebug($"DXLabImporter: Task started (ImporterVersion={ImporterVersion})", LogLevel.DebugLevel)
                               Dim SW As New Stopwatch()
                               SW.Start()

                               ' It receives the meta file and the four cache files. When it
                               ' returns True, the in-memory hashes are dropped before the hash
                               ' file is read.
                               If helper.PrepareImporterCacheForCurrentCty("DXLabImporter", ctyMgr, ctyCacheMetaFile, {knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache}) Then
                                   knownQsoHashes.Clear()
                               End If

                               ' Hashes from the file are merged into whatever the set already
                               ' holds, which is what keeps earlier rows from being counted again.
                               If System.IO.File.Exists(knownQsoHashFile) Then
                                   knownQsoHashes.UnionWith(System.IO.File.ReadAllLines(knownQsoHashFile))
                                   Logger.WriteDebug($"DXLabImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                               End If

                               ' Rows that were already hashed are skipped later on, so their
                               ' entries can only come from these deserialized tables.
                               QsoData.WorkedCallsigns = TryDeserializeCache(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(workedCallsignsCache)
                               QsoData.WorkedCountries = TryDeserializeCache(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(workedCountriesCache)
                               QsoData.WorkedCountriesModegroup = TryDeserializeCache(Of Dictionary(Of String, HashSet(Of (Band As String, ModeGroup As String))))(workedCountriesModegroupCache)

                               ' A missing or corrupt cache leaves an empty table, so the read
                               ' loop can index these dictionaries without null checks.
                               If QsoData.WorkedCallsigns Is Nothing Then QsoData.WorkedCallsigns = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))()
                               If QsoData.WorkedCountries Is Nothing Then QsoData.WorkedCountries = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))()
                               If QsoData.WorkedCountriesModegroup Is Nothing Then QsoData.WorkedCountriesModegroup = New Dictionary(Of String, HashSet(Of (Band As String, ModeGroup As String)))()

                               ' Provider für DXLab ist gleich, die Felder heißen anders
                               Dim connStr As String = $"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={mdbFilePath};Persist Security Info=False;"
                               Using conn As New System.Data.OleDb.OleDbConnection(connStr)
                                   conn.Open()
                                   ' Only these five columns are read. Freq is selected but never
                                   ' used in the loop.
                                   Dim sql As String = "SELECT [Call], [Band], [Freq], [QSO_Begin], [Mode] FROM [QSOs]"
                                   Using cmd As New System.Data.OleDb.OleDbCommand(sql, conn)
                                       Using reader = cmd.ExecuteReader()
                                           Dim i As Integer = 0
                                           While reader.Read()
                                               ' Progress is reported at rows 0, 100, 200 and so
                                               ' on. A final count that is not a multiple of 100 is
                                               ' never reported this way; it is only stored in
                                               ' QSOCount.
                                               If i Mod 100 = 0 Then
                                                   QsoData.CurrentCount = i
                                                   progress?.Report(i)
                                               End If
                                               Dim call_ As String = reader("Call").ToString().Trim().ToUpperInvariant()
                                               Dim band As String = reader("Band").ToString().Trim().ToUpperInvariant()
                                               ' Turns a band such as "20M" into "20 M"; a value
                                               ' that already has a space, such as "20 M", is left
                                               ' as it is.
                                               If band.EndsWith("M") AndAlso Not band.Contains(" ") Then band = band.Insert(band.Length - 1, " ")
                                               Dim mode As String = reader("Mode").ToString().Trim().ToUpperInvariant()
                                               Dim qsoBegin As String = reader("QSO_Begin").ToString()
                                               ' The key is built from normalized fields. Example:
                                               ' call "dl1abc " and mode "ssb" become "DL1ABC|20
                                               ' M|SSB|" followed by the raw QSO_Begin text, so
                                               ' only identical rows collide.
                                               Dim hashStr As String = ComputeHash($"{call_}|{band}|{mode}|{qsoBegin}")
                                               ' Known rows still advance i, so QSOCount counts
                                               ' every row in the table and not just the new ones.
                                               If knownQsoHashes.Contains(hashStr) Then
                                                   i += 1
                                                   Continue While
                                               Else
                                                   knownQsoHashes.Add(hashStr)
                                                   Dim modeGroup As String = FrequencyManager.GetModeGroup(mode)
                                                   If Not QsoData.WorkedCallsigns.ContainsKey(call_) Then QsoData.WorkedCallsigns(call_) = New HashSet(Of (Band As String, Mode As String))()
                                                   QsoData.WorkedCallsigns(call_).Add((band, mode))
                                                   ' A call with no CTY manager, an empty country or a
                                                   ' lookup error is filed under "UNKNOWN" instead of
                                                   ' being dropped.
                                                   Dim country As String = "UNKNOWN"
                                                   Try
                                                       If ctyMgr IsNot Nothing Then
                                                           Dim resolved = ctyMgr.ResolveCallsign(call_)
                                                           If Not String.IsNullOrWhiteSpace(resolved.Country) Then country = resolved.Country.ToUpperInvariant()
                                                       End If
                                                   Catch ex As Exception
                                                       Logger.WriteDebug($"DXLabImporter: Matching error {call_}: {ex.Message}", LogLevel.Warn)
                                                   End Try
                                                   If Not QsoData.WorkedCountries.ContainsKey(country) Then QsoData.WorkedCountries(country) = New HashSet(Of (Band As String, Mode As String))()
                                                   QsoData.WorkedCountries(country).Add((band, mode))
                                                   If Not QsoData.WorkedCountriesModegroup.ContainsKey(country) Then QsoData.WorkedCountriesModegroup(country) = New HashSet(Of (Band As String, ModeGroup As String))()
                                                   QsoData.WorkedCountriesModegroup(country).Add((band, modeGroup))
                                                   i += 1
                                               End If
                                           End While
                                           ' Written only after the reader has finished, so it
                                           ' holds the full row count of the table.
                                           QsoData.QSOCount = i
                                       End Using
                                   End Using
                               End Using

                               ' Counts are distinct country keys, with "UNKNOWN" counted as one
                               ' country when present.
                               QsoData.WorkedCountriesCount = QsoData.WorkedCountries.Count
                               QsoData.WorkedCountriesModegroupCount = QsoData.WorkedCountriesModegroup.Count

                               ' The hash file is written first and the tables after it. If a
                               ' later write throws, the Catch below deletes all four files so
                               ' hashes and tables stay in step.
                               System.IO.File.WriteAllLines(knownQsoHashFile, knownQsoHashes)
                               Using stream1 = New System.IO.FileStream(workedCallsignsCache, System.IO.FileMode.Create)
                                   Dim bf1 = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                                   bf1.Serialize(stream1, QsoData.WorkedCallsigns)
                               End Using
                               Using stream2 = New System.IO.FileStream(workedCountriesCache, System.IO.FileMode.Create)
                                   Dim bf2 = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                                   bf2.Serialize(stream2, QsoData.WorkedCountries)
                               End Using
                               Using stream3 = New System.IO.FileStream(workedCountriesModegroupCache, System.IO.FileMode.Create)
                                   Dim bf3 = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                                   bf3.Serialize(stream3, QsoData.WorkedCountriesModegroup)
                               End Using

                               ' The CTY version is saved only after all caches are written.
                               helper.SaveImporterCtyCacheVersion("DXLabImporter", ctyMgr, ctyCacheMetaFile)

                               SW.Stop()
                               ' Set only after every cache write has succeeded. Any exception
                               ' lands in the Catch, which leaves it False.
                               QsoData.LoadFinished = True

                               Logger.WriteDebug($"DXLabImporter: Completed. QSOs={QsoData.QSOCount}, Callsigns={QsoData.WorkedCallsigns.Count}, " &
                                                 $"Countries={QsoData.WorkedCountries.Count}, Modegroups={QsoData.WorkedCountriesModegroup.Count} " &
                                                 $"in {SW.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)
                           Catch ex As Exception
                               Logger.WriteDebug("DXLabImporter internal error: " & ex.ToString(), LogLevel.Error)
                               ' After a failure the hash file and the three table caches are removed,
                               ' so the next load does not reuse partly written tables.
                               Try
                                   System.IO.File.Delete(knownQsoHashFile)
                                   System.IO.File.Delete(workedCallsignsCache)
                                   System.IO.File.Delete(workedCountriesCache)
                                   System.IO.File.Delete(workedCountriesModegroupCache)
                               Catch : End Try
                               QsoData.LoadFinished = False
                           End Try
                       End Sub)
    End Function
End Class
