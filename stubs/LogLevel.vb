' Small stand-in for the maker's own logging library (Obdedex.LogWrapper), which no package
' registry serves. It replaces Obdedex.LogWrapper.LogLevel.

Namespace Obdedex.LogWrapper

    ''' <summary>
    ''' Severity of a log entry, lowest first. <see cref="None"/> means the entry is not logged.
    ''' </summary>
    Public Enum LogLevel
        Trace
        Debug
        Info
        Warn
        [Error]
        None
    End Enum

End Namespace
