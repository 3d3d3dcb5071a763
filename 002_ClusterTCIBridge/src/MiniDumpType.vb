''' <summary>
''' Flags of dbghelp's MINIDUMP_TYPE, as Form1.MiniDumpWriteDump takes them.
''' </summary>
<Flags>
Public Enum MiniDumpType As Integer
    MiniDumpWithFullMemory = &H2
    MiniDumpWithHandleData = &H4
    MiniDumpWithUnloadedModules = &H20
    MiniDumpWithIndirectlyReferencedMemory = &H40
    MiniDumpWithThreadInfo = &H1000
End Enum
