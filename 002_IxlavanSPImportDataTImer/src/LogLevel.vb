''' <summary>
''' Ordered log levels: None is 0, each later name one higher.
''' </summary>
Public Enum LogLevel
    None = 0
    Critical
    [Error]
    Warning
    Information
    Verbose
End Enum
