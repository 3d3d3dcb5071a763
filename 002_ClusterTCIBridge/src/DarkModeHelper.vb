''' <summary>
''' Dark title bars for the program's windows through DWM (Windows 10 1809 and later). Where DWM
''' is missing (older Windows, Mono) the call changes nothing and returns False.
''' </summary>
Public Module DarkModeHelper
    <Runtime.InteropServices.DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
    End Function

    Public Function UseImmersiveDarkMode(handle As IntPtr, enabled As Boolean) As Boolean
        Dim value As Integer = If(enabled, 1, 0)
        Try
            ' Attribute 20 is DWMWA_USE_IMMERSIVE_DARK_MODE; Windows 10 before 20H1 knows it as 19.
            Return DwmSetWindowAttribute(handle, 20, value, 4) = 0 OrElse DwmSetWindowAttribute(handle, 19, value, 4) = 0
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return False
        End Try
    End Function
End Module
