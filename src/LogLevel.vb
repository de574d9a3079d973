''' <summary>
''' Ranks log messages: LogEntry writes one only when the configured LogLevel setting is at least
''' its value, so a missing setting (0) still writes BaseLevelLog and LowLevelLog messages.
''' </summary>
Public Enum LogLevel
    BaseLevelLog = -1
    LowLevelLog = 0
    MediumLevelLog = 1
    HighLevelLog = 2
End Enum
