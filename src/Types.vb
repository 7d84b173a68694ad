''' <summary>The display the window is on: its size and working area, and the system DPI.</summary>
Public Class GFXInfo
    Public Class Area
        Public w, h As Integer
        Public aspectRatio As Double
    End Class
    Public Class Metrics
        Public bounds As New Area
        Public workingArea As New Area
    End Class
    Public Class Display
        Public physical As New Metrics
        Public logical As New Metrics
    End Class

    Public PrimaryDisplay As New Display
    Public dpi As Integer = 96
    ''' <summary>dpi / 96: 1 at 96 DPI, 1.5 at 144 DPI.</summary>
    Public dpiScaleMultiplier As Double = 1

    Public Sub New()
        Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            dpi = CInt(g.DpiX)
        End Using
        dpiScaleMultiplier = dpi / 96
    End Sub
End Class

''' <summary>A window size from meta.db's rez_all table, and how the engine uses it on this screen.</summary>
Public Class AuResolution
    Public Property w As Integer
    Public Property h As Integer
    ''' <summary>The family of sizes (rez_all.desc) and its aspect ratio (rez_all.r).</summary>
    Public Property desc As String
    Public Property r As String
    ''' <summary>Position in the list of sizes that fit the screen.</summary>
    Public Property index As Integer
    ''' <summary>Page zoom at this size: w over the authored width.</summary>
    Public Property zoom As Decimal
    Public Property use As Boolean
    Public Property maximized As Boolean
    Public Property centerBrowser As Boolean
    Public Property perfectFitMaximized As Boolean
    Public Property bestWorkingAreaFit As Boolean
End Class

''' <summary>An element's position in the page, in pixels.</summary>
Public Class ElementPos
    Public x As Integer
    Public y As Integer
End Class

''' <summary>What the browser answered to a script it evaluated.</summary>
Public Class JalsaRixJavascriptResponse
    Public Message As String
    Public Result As Object
    Public Success As Boolean?
End Class

''' <summary>Data for a page view event.</summary>
Public Class ViewData
End Class

''' <summary>The script that WebUI.ScraperDeferScriptExecute runs later in the scraper.</summary>
Public Class deferExecParams
    Public code As String
End Class

''' <summary>The level of a message written to the page's developer console.</summary>
Public Enum ConsoleMsg
    eui_Log
    eui_Info
    eui_Warning
End Enum

''' <summary>Win32 MONITOR_DPI_TYPE.</summary>
Public Enum DpiType
    Effective = 0
End Enum

Namespace MiscUtils
    ''' <summary>The window resolutions an app can author its pages for.</summary>
    Public Enum CommonResolutions
        commonRez_1280_720_16x9_720p
        commonRez_1280_800_16x10
        commonRez_1280_960_4x3
        commonRez_1280_1024_10x8
        commonRez_1366_768_16x9
        commonRez_1440_900_16x10
        commonRez_1600_900_16x9
        commonRez_1680_1050_16x10
        commonRez_1920_1080_16x9_1080p
        commonRez_1920_1200_16x10
        commonRez_2560_1440_16x9_QHD
        commonRez_3840_1600_WideScreen
        commonRez_3840_2160_16x9_HD
    End Enum
End Namespace
