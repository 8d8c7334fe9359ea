Namespace BL
''' <summary>
''' The level names the callers hand to DebugMessage(Short, …). DebugMessage writes level 1
''' from DebugLevel 1, 2 (errors and warnings) from 2, 3 (non-fatal asserts) from 3 and 4 (all
''' asserts) from 4.
''' </summary>
Partial Friend Class Debug
    Public Enum DebugLevel As Short
        Information = 1
        Err = 2
        DebugError = 2
        Warning = 2
        DebugInformation = 3
        Debug = 4
    End Enum
    Public Enum DebugLevels As Short
        DebugImportant = 1
        SendMail_RFRA = 3
        MemoryAndPerformance = 4
    End Enum
    Public Enum DebugType As Short
        Err = 2
    End Enum
    Public Enum OutputType As Short
        Action = 1
        [Error] = 2
    End Enum
    Public Enum ErrorTypeEnum As Short
        Release = 1
    End Enum
    Public Enum MSG_ERROR_OR_WARNING As Short
        MSG_WARNING = 2
    End Enum
    Public Enum SeverityEnum As Short
        Warning = 2
    End Enum
    Public Enum KHTraceEventType As Short
        [Error] = 2
    End Enum
End Class

Friend Enum LogLevel As Short
    DebugLevErr = 2
    DebugLev = 3
End Enum

Friend Enum infType As Short
    [error] = 2
    warning = 2
End Enum

Friend Class NLogLogger
    Public Enum LogLevels As Short
        levError = 2
    End Enum
End Class
End Namespace
