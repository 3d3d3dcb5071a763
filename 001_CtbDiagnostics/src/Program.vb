' Starts the Windows Forms message loop with the diagnostic report dialog.
Imports System.Windows.Forms

Module Program
<STAThread>
Public Sub Main()
    Application.EnableVisualStyles()
    Application.SetCompatibleTextRenderingDefault(False)
    Application.Run(New ReportForm())
End Sub
End Module
