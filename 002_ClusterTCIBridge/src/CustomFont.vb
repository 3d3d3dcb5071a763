' Turns font files embedded as resource byte arrays into GDI+ fonts on demand. The first request
' for a name makes GetInstance call LoadFont, which builds that font's private collection and
' keeps it in module-level state. Later requests reuse that collection for the rest of the
' process. Every call returns a new Font built from the collection's first family, and the caller
' is responsible for disposing it.
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Drawing

Module CustomFont
    Private _pfcDSEG7 As Text.PrivateFontCollection = Nothing
    Private _pfcVCR As Text.PrivateFontCollection = Nothing
    Private _pfcArcade As Text.PrivateFontCollection = Nothing
    Private _pfcSubway As Text.PrivateFontCollection = Nothing
    Private _pixelLCD7 As Text.PrivateFontCollection = Nothing
    Private _gomarice_super_g_type_2 As Text.PrivateFontCollection = Nothing
    Private _lcdmu As PrivateFontCollection = Nothing ' Added LCDMU

    ' Property to retrieve a font instance
    Public ReadOnly Property GetInstance(ByVal Size As Single, ByVal style As FontStyle, ByVal fontname As String) As Drawing.Font
        Get
            ' Only DSEG7, PixelLCD7, Gomarice and LCDMU are recognised; any other name returns
            ' Nothing, so callers have to check the result before using it.
            Select Case fontname
                Case "DSEG7"
                    If _pfcDSEG7 Is Nothing Then LoadFont(fontname)
                    ' Families(0) takes the first family provided by the loaded file; the same
                    ' lookup is used for each of the four names.
                    Return New Drawing.Font(_pfcDSEG7.Families(0), Size, style)

                Case "PixelLCD7"
                    If _pixelLCD7 Is Nothing Then LoadFont(fontname)
                    Return New Drawing.Font(_pixelLCD7.Families(0), Size, style)

                Case "Gomarice"
                    If _gomarice_super_g_type_2 Is Nothing Then LoadFont(fontname)
                    Return New Drawing.Font(_gomarice_super_g_type_2.Families(0), Size, style)

                Case "LCDMU" ' Load new LCDMU font
                    If _lcdmu Is Nothing Then LoadFont(fontname)
                    Return New Drawing.Font(_lcdmu.Families(0), Size, style)

                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ' Subroutine to load a custom font from resources
    Private Sub LoadFont(fontname)
        Try
            Select Case fontname
                Case "DSEG7"
                    _pfcDSEG7 = New Text.PrivateFontCollection
                    ' AddMemoryFont takes a pointer, so the resource bytes are copied into an
                    ' unmanaged block of the same length. GDI+ draws from that block, so it stays
                    ' allocated as long as the collection, which lives for the whole process.
                    Dim memDSEG7 As IntPtr = Marshal.AllocCoTaskMem(My.Resources.DSEG7Classic_BoldItalic.Length)
                    Marshal.Copy(My.Resources.DSEG7Classic_BoldItalic, 0, memDSEG7, My.Resources.DSEG7Classic_BoldItalic.Length)
                    _pfcDSEG7.AddMemoryFont(memDSEG7, My.Resources.DSEG7Classic_BoldItalic.Length)

                Case "PixelLCD7"
                    _pixelLCD7 = New Text.PrivateFontCollection
                    ' Follows the same steps as DSEG7: allocate an unmanaged block the size of the
                    ' resource, copy the bytes into it and register the block with the collection.
                    Dim mempixelLCD7 As IntPtr = Marshal.AllocCoTaskMem(My.Resources.pixel_lcd_7.Length)
                    Marshal.Copy(My.Resources.pixel_lcd_7, 0, mempixelLCD7, My.Resources.pixel_lcd_7.Length)
                    _pixelLCD7.AddMemoryFont(mempixelLCD7, My.Resources.pixel_lcd_7.Length)

                Case "Gomarice"
                    _gomarice_super_g_type_2 = New Text.PrivateFontCollection
                    Dim memGomarice As IntPtr = Marshal.AllocCoTaskMem(My.Resources.gomarice_super_g_type_2.Length)
                    Marshal.Copy(My.Resources.gomarice_super_g_type_2, 0, memGomarice, My.Resources.gomarice_super_g_type_2.Length)
                    _gomarice_super_g_type_2.AddMemoryFont(memGomarice, My.Resources.gomarice_super_g_type_2.Length)

                Case "LCDMU" ' Added LCDMU font loading
                    _lcdmu = New PrivateFontCollection
                    Dim memlcdmu As IntPtr = Marshal.AllocCoTaskMem(My.Resources.LCDMU___.Length)
                    Marshal.Copy(My.Resources.LCDMU___, 0, memlcdmu, My.Resources.LCDMU___.Length)
                    _lcdmu.AddMemoryFont(memlcdmu, My.Resources.LCDMU___.Length)
            End Select
        Catch ex As Exception
        End Try
    End Sub
End Module
