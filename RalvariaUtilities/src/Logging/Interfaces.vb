' Declares log severity and source codes plus a delegate signature that log writers take, and
' separately a module-level constant marking an invalid integer value.
Namespace Logging
''' <summary>
''' Nonzero values are distinct powers of two, so severities can be combined bitwise into a mask,
''' with NONE as the empty mask.
''' </summary>
Public Enum LOG_TYPE
    NONE = 0
    [ERROR] = 1
    WARNING = 2
    INFO = 4
    DEBUG = 8
    VERBOSE = 16
End Enum

Public Enum LOG_SOURCE
    UNKNOWN = -1
    DESKTOP_APPLICATION = 0
    [SERVICE] = 1
    HANDHELD_SERVER = 2
    RFID = 3
    DATA_MANAGER = 4
    XPRESS_REPORTS = 5
    DATABASE = 6
End Enum

Public Delegate Sub WriteLogDelegate(ByVal sMsg As String, ByVal iType As LOG_TYPE, ByVal iSource As LOG_SOURCE)
End Namespace
Public Module mWiegandBadgeInput

    Public Const INVALID_VALUE As Integer = -1

End Module
