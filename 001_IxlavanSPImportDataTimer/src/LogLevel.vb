''' <summary>
''' Ordered severities, from None up to VerboseDebug; messages at or below the configured level get
''' logged.
''' </summary>
Public Enum LogLevel
    None
    Critical
    [Error]
    Warning
    Information
    Verbose
    VerboseDebug
End Enum
