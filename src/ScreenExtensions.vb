' Declares Win32 calls that find the monitor under a screen point and read its DPI, plus enums for
' window hit-test codes, UI style and Fomantic UI theme choice. POINTAPI is laid out sequentially
' so its two integers marshal in order as the native point.
Imports System.Runtime.InteropServices

Module ScreenExtensions
    <StructLayout(LayoutKind.Sequential)>
    Public Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' Flags for MonitorFromPoint when the point lies on no monitor: return null, the primary
    ''' monitor or the nearest one.
    ''' </summary>
    Private Enum MonitorOptions As UInteger
        MONITOR_DEFAULTTONULL = &H0
        MONITOR_DEFAULTTOPRIMARY = &H1
        MONITOR_DEFAULTTONEAREST = &H2
    End Enum

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function MonitorFromPoint(pt As POINTAPI, dwFlags As MonitorOptions) As IntPtr
    End Function

    <DllImport("Shcore.dll")>
    Private Function GetDpiForMonitor(<[In]> hmonitor As IntPtr, <[In]> dpiType As DpiType, ByRef dpiX As UInteger, ByRef dpiY As UInteger) As IntPtr
    End Function

End Module

''' <summary>
''' Values match the Win32 WM_NCHITTEST results.
''' </summary>
Public Enum NCHITTEST
    HTCAPTION = 2
    HTLEFT = 10
    HTRIGHT = 11
    HTTOP = 12
    HTTOPLEFT = 13
    HTTOPRIGHT = 14
    HTBOTTOM = 15
    HTBOTTOMLEFT = 16
    HTBOTTOMRIGHT = 17
End Enum

Public Enum EUIStyles
    [eui_SemanticUI] = 1
End Enum

Public Enum FomanticUIVersions
    [fui_NO_FomanticUI] = -2
    [fui_Custom_theme] = -1
    ''' <summary>
    ''' Later members count up from here, so fui_v281_classic_theme is 2 and fui_v286_Default_Theme
    ''' is 9.
    ''' </summary>
    [fui_v277_classic_theme] = 1
    [fui_v281_classic_theme]
    [fui_v281_3D_accented_theme]
    [fui_v282_3D_accented_theme]
    [fui_v283_with_theme_tweaks]
    [fui_v284_with_theme_tweaks]
    [fui_v284_Default_Theme]
    [fui_v285_Default_Theme]
    [fui_v286_Default_Theme]

End Enum
