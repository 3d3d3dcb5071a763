''' <summary>
''' Declares two enums with explicit values: the level of a log message and a filter choice for log
''' output.
''' </summary>
Public Enum LogLevel
DebugLevel = 0
Info = 1
[Error] = 2
Warn = 3
[Trace] = 4
State = 5
Mem = 6
End Enum


''' <summary>
''' This enum is separate from LogLevel, and members with the same names have different values here,
''' such as Warn and Error.
''' </summary>
Public Enum LogOutputFilter
All = 0
Info = 1
[Warn] = 2
[Error] = 3
Extended = 4
End Enum
