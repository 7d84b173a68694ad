''' <summary>
''' What an app hands to New EUIAppForm: its name, its EuiApp, the start page and how the window,
''' the browser and the page transitions behave. Unset members keep the engine's defaults.
''' </summary>
Public Class EUIAppSettings
    Public appName As String = ""
    Public myApp As EuiApp
    ''' <summary>A page name such as "index.html" (read as clr://html/index.html) or a full clr:// URL.</summary>
    Public startPage As String = ""
    Public ajaxResponder As IAJAXResponder
    Public allowF5Refresh As Boolean = False
    Public waitBGImageURL As String = ""
    Public showDevToolsOnStartUp As Boolean = False
    ''' <summary>The resolution the pages are authored for.</summary>
    Public resolutiuonMode As MiscUtils.CommonResolutions = MiscUtils.CommonResolutions.commonRez_1920_1080_16x9_1080p
    Public autoScaleUI As Boolean = True
    Public windowedWidth As Integer = 0
    Public windowedHeight As Integer = 0
    Public allowBackSpaceKey As Boolean = False
    Public allowResizeInNonScaledMode As Boolean = False
    Public clearCacheOnStartup As Boolean = False
    Public masterPageHandler As BasePageHandler
    Public GPUAcceleration As Boolean = True
    Public allowHamburgerMenu As Boolean = False
    Public allowDevTools As Boolean = False
    Public simulateRunningAsEXE As Boolean = False
    Public fomanticUIVersion As FomanticUIVersions = FomanticUIVersions.fui_v286_Default_Theme
    Public useEmbeddedLibrariesAndCSS As Boolean = False
    ''' <summary>Steam is used only when this is above 0 and the app was installed through Steam.</summary>
    Public steamAppId As UInteger = 0
    Public supressAUStartUpLogo As Boolean = False
    Public _AUBearerToken As String = ""
    Public min_width_when_not_auto_scaled As Integer = 1280
    Public min_height_when_not_auto_scaled As Integer = 720
    Public auto_scale_to_largest_possible_size As Boolean = True
    Public enableWebScrapingEngine As Boolean = False
    Public showWaitSpinnerOnPageTransition As Boolean = False
    Public waitSpinnerOverlayOpacity As Double = 0
    Public playTransitionSound As Boolean = False
    Public transitionSoundResourceName As String = ""
    Public rootDir As String = ""
End Class
