''' <summary>
''' Wraps the kernel32 GetSystemTime and SetSystemTime calls, which read or set the UTC clock
''' through a SYSTEMTIME passed ByRef whose eight 16-bit fields follow the Win32 layout. A shared
''' local UTC offset in seconds is computed once, when the class is first used.
''' </summary>
Public Class clsSysTime
    Public Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure

    Public Declare Function GetSystemTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInt32
    Public Declare Function SetSystemTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInt32

    Public Shared myUtcOffsetSEC As Double = TimeZone.CurrentTimeZone.GetUtcOffset(Now).TotalSeconds

End Class
