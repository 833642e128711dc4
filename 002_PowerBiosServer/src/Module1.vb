' Holds the WMI handles and strings that the service shares across its calls. WatchWMI fills
' GetWmi, AcpiFunction, TempPath and GarneliaOBJ, which OnCustomCommand and HandleEvent then use,
' so WatchWMI must succeed first. It also declares Win32 imports and the SYSTEMTIME layout that
' they take by reference.
Imports System.Runtime.InteropServices

Module Module1

    Public GetWmi As WbemScripting.SWbemServices
    Public AcpiFunction As WbemScripting.SWbemObjectSet
    ''' <summary>
    ''' Reused as the For Each variable in WatchWMI, then rebound to the GARNELIA_GET instance that
    ''' HandleEvent calls GetEvent on.
    ''' </summary>
    Public GarneliaOBJ As WbemScripting.SWbemObject
    Public WithEvents GarneliaEVNT As WbemScripting.SWbemSink
    Public TempPath, EVID, value As String

    Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnstring As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

    Declare Function GetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME) As UInteger
    Declare Function SetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME) As UInteger

    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in declaration order, matching the Win32
    ''' structure passed by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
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

End Module
