' Builds the one WebUI engine, which hosts CefSharp Chromium browsers inside a WinForms form, and
' declares the state the rest of the partial class shares. The constructor copies its options into
' fields, publishes itself and other objects through ModGlobals, creates the per-user AppData
' folders and unpacks embedded archives into them, then resolves the app directory. It then fills
' a CefSettings object and calls Cef.Initialize before any ChromiumWebBrowser is created, so these
' settings rather than CefSharp defaults are in force. Whether a debugger is attached changes many
' defaults along the way. Any exception is caught, reported in a message box, and leaves
' _webUI_Initialized False.
#Region "imports"

Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Concurrent

Imports System.Text

Imports CefSharp
Imports CefSharp.WinForms

Imports System.Web

Imports JalsaRix.HelperLib
Imports JalsaRix.MiscUtils

Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports System.Media
Imports System.Reflection
Imports Newtonsoft.Json

#End Region

Partial Public Class WebUI
    Implements IDisposable

#Region "Fields"

    Private _cutsceneAudioChannel As Integer = 0
    Private _cutsceneStopAudioOnClose As Boolean = True
    Friend _modalMode As Boolean
    Friend _pageState As New Dictionary(Of String, Object)
    Private pageState As Object
    Friend _factory As ElectricSchemeHandlerFactory
    Friend hasMasterPage As Boolean
    Friend masterPageHandler As BasePageHandler
    Friend masterPageHandlerSearchCompleted As Boolean

    ''' <summary>
    ''' A ConcurrentDictionary, so include handlers can be added and looked up from more than one
    ''' thread without an explicit lock.
    ''' </summary>
    Friend _dicIncludeHandlers As New ConcurrentDictionary(Of String, IPageIncludeHandler)

    Friend useDefaultMasterPage As Boolean = True

    Friend _userRequestedCancelProcess As Boolean
    Friend _forceReloadOnNav As Boolean
    Friend _executeCodeOnLoadEnd As String = ""
    Friend _url As String = ""


    Private _queryUnloadCancel As Boolean
    Private redirectPageAfterActivate As String = ""

    Friend _fontSize As Double = 1

    Private _browserInitialized As Boolean = False
    Private _browserVisible As Boolean = False

    ''' <summary>
    ''' Kept as a stack: the most recently pushed HistoryElement is the first one taken off.
    ''' </summary>
    Private _history As New Stack(Of HistoryElement)
    Private _browserHwnd As IntPtr = 0
    Friend BrowserWebView As ChromiumWebBrowser

    Private _appDir As String = ""
    Friend _restoreThisHandler As BasePageHandler
    Private _browserCompatMode As Boolean

    Private _repository As CefSharp.Internals.JavascriptObjectRepository

    Private _appName As String = ""
    Private _api As New API

    Private _lastNavExternal As Boolean
    Private _lastNavWwwURI As Uri

    Public Proxy As New Proxy
    Public ProxyInclude As New ProxyInclude

    Private _mousePos As System.Drawing.Point
    Private _customNonClientAreaHeight As Integer = 0
    Private _contentAreaSelector As String = ""

    Private _pageLoadComplete As Boolean = False
    Private _allowF5Refresh As Boolean = False
    Private _autoScaleWidth As Integer = 0
    Private _headerHeight As Integer = 0
    Private _btnBackSelector As String = ".eui-back"
    Private _btnBackSelectorUser As String = ".eui-back-user"
    Private _minimizeButtonSelector As String = ""
    Private _closeButtonSelector As String = ""
    Private _fullScreenButtonSelector As String = ""
    Private _restoreWindowButtonSelector As String = ""

    Private arrivedViaBackButton As Boolean = False
    Friend _restorePageState As Boolean = False

    Friend _arrivedViaBackButton As Boolean = False
    Private _arrivedViaF5Refresh As Boolean = False
    Private _addToHistory As Boolean = True
    ''' <summary>GoToPage's preserveHistory, taken by the navigation it starts.</summary>
    Private _preserveHistory As Boolean = True
    Private _disableUIOnLoad As Boolean = True

    Friend _setScrollPosOnLoadEnd As Integer = 0
    Private _showDevToolsOnStartUp As Boolean = False
    Friend _uiDisabled As Boolean = False
    Private _customSemantic As Boolean = False


    ''' <summary>
    ''' Set only when a bundled Fomantic UI archive is unpacked in the constructor; for the custom
    ''' theme and for higher versions it stays empty.
    ''' </summary>
    Private _formanticPath As String = ""


    ''' <summary>
    ''' All of these AppData paths are filled in by the constructor from AppData_root_dir; the
    ''' Friend ones are visible to the rest of the assembly, the Dim ones only inside this class.
    ''' </summary>
    Friend AppData_root_dir As String = ""
    Dim AppData_static_data_dir As String = ""
    Dim AppData_database_dir As String = ""
    Friend AppData_temp_dir As String = ""
    Dim AppData_saves_dir As String = ""
    Dim AppData_extensions_dir As String = ""

    ''' <summary>
    ''' Both the default and the active version start at the same value; the constructor overwrites
    ''' the active one from its argument.
    ''' </summary>
    Private _defaultFomanticVersion As FomanticUIVersions = FomanticUIVersions.fui_v286_Default_Theme
    Friend _fomanticUIVersion As FomanticUIVersions = FomanticUIVersions.fui_v286_Default_Theme

    Private _GPUAcceleration As Boolean = True
    Private _allowRestore As Boolean = True
    Private allowmaximize As Boolean = True
    Private rezAllowsMaximize As Boolean = False
    Private _allowBackSpaceKey As Boolean = False
    Private localPathReplace As String = ""
    Private localFirstLoad As Boolean = True
    Friend _allowHamburgerMenu As Boolean = False
    Private _gfx As New GFXInfo
    Private _pendingJSCode As New List(Of String)
    Private _resolutionTarget As CommonResolutions = MiscUtils.CommonResolutions.commonRez_1920_1080_16x9_1080p
    Private _loadingBrandNewPage As Boolean = True
    ''' <summary>
    ''' The constructor sets this to the GFXInfo DPI multiplier when the UI is not auto-scaled and
    ''' to exactly 1 when it is.
    ''' </summary>
    Private _formSizeMultiplier As Double = 1.0
    Private _supressAUStartUpLogo As Boolean = False

    Friend VB As New VB
    Private _pendingConsoleMessages As New List(Of PendingConsoleMessage)
    Private _userDisableBackspace As Boolean = False
    Private _dicExtScripts As New Dictionary(Of String, String)
    Private _prevRezIndex As Int32 = -99
    Private _dicBatch As New Dictionary(Of String, System.Text.StringBuilder)
    Private _inBatch As Boolean = False
 
    Friend _failsafeHideCheck As Boolean = False

    Private _prevRAFTicks As Int32 = 0
    Private myPageState As Object = New Object
    Private _prevMax As Boolean = False

    ''' <summary>
    ''' Both click-handler maps compare keys ignoring case, so "MyButton" and "mybutton" address the
    ''' same entry.
    ''' </summary>
    Private _dicClickHandlerCallbacks As New Dictionary(Of String, clickHandler)(StringComparer.OrdinalIgnoreCase)
    Private _dicClickHandlerSelectors As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private _lastTimerDelta As Int32 = 0

    Private _dicAddedControls As New Dictionary(Of String, ControlBaseCoords)
    Private _inputFieldOnFocusState As String

    Private _showDebugScraprPage As Boolean = False
    Private _scraperInjectJQuery As Boolean = True
    Public _dicExposed As New Dictionary(Of String, Object)

#End Region

#Region "Constructor"
    ''' <summary>
    ''' ** NOTE : Singleton must be set in caller - we want only one instance to exist. **
    ''' </summary>
    ''' <param name="host">The actual Form or Form derived object that will act as a "web view"</param>
    ''' <param name="appName">The application name reported to cefsharp</param>
    ''' <param name="startPage">Where to begin browsing</param>
    Friend Sub New(host As Form,
                   appName As String,
                   myApp As EuiApp, startPage As String,
                    ajaxResponder As IAJAXResponder,
                   allowF5Refresh As Boolean,
                   waitBGImageURL As String,
                   showDevToolsOnStartUp As Boolean,
                   resolutionTarget As CommonResolutions,
                   autoScaleUI As Boolean,
                   windowedWidth As Integer,
                   windowedHeight As Integer,
                   allowBackSpaceKey As Boolean,
                   allowResizeInNonScaledMode As Boolean,
                   clearCacheOnStartup As Boolean,
                   masterPageHandler As BasePageHandler,
                   GPUAcceleration As Boolean,
                   allowHamburgerMenu As Boolean,
                   allowDevTools As Boolean,
                   simulateRunningAsEXE As Boolean,
                   fomanticUIVersion As FomanticUIVersions,
                   useEmbeddedLibrariesAndCSS As Boolean,
                   steamAppId As UInt32,
                   supressAUStartUpLogo As Boolean,
                   _AUBearerToken As String,
                   min_width_when_not_auto_scaled As Integer,
                   min_height_when_not_auto_scaled As Integer,
                   auto_scale_to_largest_possible_size As Boolean,
                   enableWebScraping As Boolean,
                   showWaitPage As Boolean,
                   waitSpinnerOverlayOpacity As Double,
                   playTransitionSound As Boolean,
                   transitionSoundResourceName As String,
                  rootDir As String
    )

        Try

            ' Published first and never cleared, so the global points at this instance even if a
            ' later step throws and the catch block runs.
            ModGlobals.g_WebUI = Me

            ' The caller's simulate flag is honoured only under a debugger; a normal run always
            ' behaves as the real executable.
            If Utils.debuggerAttached() Then
                Utils.simulateRunningAsEXE = simulateRunningAsEXE
            Else
                Utils.simulateRunningAsEXE = False
            End If

            ' With sound off the resource name is blanked; with sound on, an empty name keeps
            ' whatever value the field already holds. A Nothing name would throw on .Length and
            ' end in the outer Catch.
            _playTransitionSound = playTransitionSound
            If playTransitionSound = False Then
                _transitionSoundResourceName = ""
            Else
                If transitionSoundResourceName.Length Then
                    _transitionSoundResourceName = transitionSoundResourceName
                End If
            End If

            _waitSpinnerOverlayOpacity = waitSpinnerOverlayOpacity
            _enableWebScraping = enableWebScraping
            _showWaitPage = showWaitPage
            _auto_scale_to_largest_possible_size = auto_scale_to_largest_possible_size
            ' Under a debugger the start-up logo is always suppressed, whatever the caller passed.
            _supressAUStartUpLogo = supressAUStartUpLogo OrElse Utils.debuggerAttached()
            _allowResizeInNonScaledMode = allowResizeInNonScaledMode
            _min_width_when_not_auto_scaled = min_width_when_not_auto_scaled
            _min_height_when_not_auto_scaled = min_height_when_not_auto_scaled
            _resolutionTarget = resolutionTarget
            _autoScaleUI = autoScaleUI
            ' Example: not auto-scaled on a display whose GFXInfo multiplier is 1.5 gives a form
            ' size multiplier of 1.5; auto-scaled always gives 1.
            If Not _autoScaleUI Then
                _formSizeMultiplier = _gfx.dpiScaleMultiplier
            Else
                _formSizeMultiplier = 1
            End If
            _useEmbeddedLibrariesAndCSS = useEmbeddedLibrariesAndCSS
            Me.SteamAppId = steamAppId


            ' Every AppData folder below is derived from this root:
            ' LocalApplicationData\TelbenorUnlimited\<assembly name>.
            AppData_root_dir = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "TelbenorUnlimited", My.Application.Info.AssemblyName)
            ' Recovery runs before this run's launch file is created. When it runs,
            ' clearCacheOnStartup is forced False so the cache clearing further down is skipped.
            If abnormalShutDown() OrElse hostWantsToClearData() Then
                cleanupAfterAbnormalShutdown()
                clearCacheOnStartup = False
            End If
            createLaunchFile()

            ' Under a debugger the extensions folder is three levels above the executable's
            ' folder; otherwise it is app\extensions beside the executable. In neither case is it
            ' under AppData_root_dir.
            If Utils.debuggerAttached Then
                AppData_extensions_dir = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\..\app\extensions")
            Else
                AppData_extensions_dir = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "app", "extensions")
            End If


            ' Failure to create the extensions folder is swallowed here, while failures creating
            ' the AppData folders below go to the outer Catch.
            Try
                If Not My.Computer.FileSystem.DirectoryExists(AppData_extensions_dir) Then
                    My.Computer.FileSystem.CreateDirectory(AppData_extensions_dir)
                End If
            Catch ex As Exception

            End Try

            If Not My.Computer.FileSystem.DirectoryExists(AppData_root_dir) Then
                My.Computer.FileSystem.CreateDirectory(AppData_root_dir)
            End If

            AppData_temp_dir = System.IO.Path.Combine(AppData_root_dir, "_tmp")
            If Not My.Computer.FileSystem.DirectoryExists(AppData_temp_dir) Then
                My.Computer.FileSystem.CreateDirectory(AppData_temp_dir)
            End If

            ' The ApplicationData path is stored in the global g_AppDataDir rather than in a
            ' field.
            g_AppDataDir = System.IO.Path.Combine(AppData_root_dir, "ApplicationData")
            If Not My.Computer.FileSystem.DirectoryExists(g_AppDataDir) Then
                My.Computer.FileSystem.CreateDirectory(g_AppDataDir)
            End If

            AppData_static_data_dir = System.IO.Path.Combine(AppData_root_dir, "data_static")
            If Not My.Computer.FileSystem.DirectoryExists(AppData_static_data_dir) Then
                My.Computer.FileSystem.CreateDirectory(AppData_static_data_dir)
            End If

            AppData_database_dir = System.IO.Path.Combine(AppData_root_dir, "database")
            If Not My.Computer.FileSystem.DirectoryExists(AppData_database_dir) Then
                My.Computer.FileSystem.CreateDirectory(AppData_database_dir)
            End If

            AppData_saves_dir = System.IO.Path.Combine(AppData_root_dir, "saves")
            If Not My.Computer.FileSystem.DirectoryExists(AppData_saves_dir) Then
                My.Computer.FileSystem.CreateDirectory(AppData_saves_dir)
            End If

            _fomanticUIVersion = fomanticUIVersion
            _customSemantic = (_fomanticUIVersion = FomanticUIVersions.fui_Custom_theme)
            ' Only theme values below fui_v285_Default_Theme that are not the custom theme unpack a
            ' bundled archive into AppData\semantic. The custom theme and higher values skip extraction.
            If _customSemantic = False AndAlso _fomanticUIVersion < FomanticUIVersions.fui_v285_Default_Theme Then

                Dim zip As String = ""
                ' Maps each bundled theme value to the name of its embedded archive.
                Select Case _fomanticUIVersion
                    Case FomanticUIVersions.fui_v277_classic_theme
                        zip = "fomanticui_277.zip"
                    Case FomanticUIVersions.fui_v281_classic_theme
                        zip = "fomanticui_281.zip"
                    Case FomanticUIVersions.fui_v281_3D_accented_theme
                        zip = "fomanticui_281_3d_accents_theme.zip"
                    Case FomanticUIVersions.fui_v282_3D_accented_theme
                        zip = "fomanticui_282_3d_accents_theme.zip"
                    Case FomanticUIVersions.fui_v283_with_theme_tweaks
                        zip = "fomanticui_283_custom_theme.zip"
                    Case FomanticUIVersions.fui_v284_with_theme_tweaks
                        zip = "fomanticui_284a.zip"
                    Case FomanticUIVersions.fui_v284_Default_Theme
                        zip = "fomanticui_284_default.zip"
                End Select
                ' Every extracted theme goes into the same AppData\semantic folder.
                _formanticPath = System.IO.Path.Combine(AppData_root_dir, "semantic")
                If Not My.Computer.FileSystem.DirectoryExists(_formanticPath) Then
                    My.Computer.FileSystem.CreateDirectory(_formanticPath)
                End If

                Utils.extractEmbedded_AU_ZipResource(zip, _formanticPath, False)

            End If

            ' Each archive is extracted only when an embedded resource of that name exists; the
            ' two calls differ only in their last Boolean argument.
            If Utils.resourceExists("data_static.zip") Then
                Compression.extractEmbeddedZipResource("data_static.zip", AppData_static_data_dir, Nothing, True, True)
            End If

            If Utils.resourceExists("database.zip") Then
                Compression.extractEmbeddedZipResource("database.zip", AppData_database_dir, Nothing, True, False)
            End If


            ' Dev tools are always allowed under a debugger.
            _allowDevTools = (allowDevTools Or Utils.debuggerAttached())
            _GPUAcceleration = GPUAcceleration


            ' getWidthHtForCommonRez is called once per dimension and its w and h are stored as
            ' the fixed target resolution.
            _targetFixedResolutionWidth = getWidthHtForCommonRez(_resolutionTarget).w
            _targetFixedResolutionHeight = getWidthHtForCommonRez(_resolutionTarget).h

            ' An empty appName falls back to the assembly name; a Nothing appName would throw on
            ' .Length.
            If appName.Length = 0 Then
                _appName = My.Application.Info.AssemblyName
            Else
                _appName = appName
            End If

            _appForm = host


            ' Not auto-scaled: the caller's minimum size is applied. Auto-scaled: a fixed 1280 x
            ' 720 minimum is used.
            If Not _autoScaleUI Then
                _appForm.MinimumSize = New Size(_min_width_when_not_auto_scaled, _min_height_when_not_auto_scaled)
            Else
                _appForm.MinimumSize = New Size(1280, 720) ' reasonable starting value for mininimum size...
            End If

            ' Runs only after _appForm and the scaling fields are set, so internalInit sees them.
            internalInit(host)

            ' Steam is used only when a non-zero app id is given and InstalledUsingSteam returns
            ' True; an id of 0 always disables it.
            If steamAppId > 0 AndAlso InstalledUsingSteam() Then
                UsingSteam = True
                validateSteam()
            Else
                UsingSteam = False
            End If

            ' When a Steam restart is required the process ends with exit code 0 before any
            ' browser is created.
            If UsingSteam AndAlso Steam_RestartRequired Then
                Me.Dispose()
                Application.Exit()
                Environment.Exit(0)
                Return
            End If

            ' Nothing leaves the existing _AJAXResponder unchanged.
            If Not ajaxResponder Is Nothing Then
                _AJAXResponder = ajaxResponder
            End If

            ' Supplying a handler sets the search-completed flag along with it; without one both
            ' fields keep their defaults of False and Nothing.
            If Not masterPageHandler Is Nothing Then
                Me.masterPageHandlerSearchCompleted = True
                Me.masterPageHandler = masterPageHandler
            End If

            ' Dev tools on start-up need a debugger. With a debugger process present, the saved
            ' Chromium profile's exit_type is rewritten from Crashed to Normal, so the next
            ' session does not see the previous exit as a crash.
            If Utils.debuggerAttached() AndAlso showDevToolsOnStartUp Then
                If _debuggerProcess IsNot Nothing Then
                    Dim prefsPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "debugger_cache\Default\Preferences")
                    If My.Computer.FileSystem.FileExists(prefsPath) Then
                        System.IO.File.WriteAllText(prefsPath, My.Computer.FileSystem.ReadAllText(prefsPath).Replace("""exit_type"": ""Crashed""", """exit_type"": ""Normal"""))
                    End If
                End If
            Else
                showDevToolsOnStartUp = False
            End If

            If startPage.Length > 0 AndAlso (Not startPage.ToLower.StartsWith("clr://html/") AndAlso Not startPage.ToLower.StartsWith("http://clr/") AndAlso Not startPage.ToLower.StartsWith("https://clr/") AndAlso Not startPage.ToLower.StartsWith("http://eui/") AndAlso Not startPage.ToLower.StartsWith("http://fs/")) Then
                startPage = String.Format("clr://html/{0}", startPage)
            End If

            _appForm.Text = String.Empty

            _allowHamburgerMenu = allowHamburgerMenu
            _allowBackSpaceKey = allowBackSpaceKey
            ' A debugger always allows the Backspace key.
            If Utils.debuggerAttached() Then
                _allowBackSpaceKey = True

            End If

            _showDevToolsOnStartUp = showDevToolsOnStartUp

            Registry = New JalsaRix.MiscUtils.RegistryUtils

            ' MemDB and InMemoryTempDB refer to the same SQLite object.
            InMemoryTempDB = New JalsaRix.Au.DataAccess.SQLite

            MemDB = InMemoryTempDB

            Me.useDefaultMasterPage = useDefaultMasterPage

            ' A Nothing URL is stored as an empty string.
            ModGlobals.g_WaitBGImageURL = If(waitBGImageURL, "")
            HelperLib.adjustFormForCssThemeColors(ModGlobals.g_HostForm, False)

            ModGlobals.g_API = _api
            ModGlobals.g_myApp = myApp

            ' Under a debugger the app folder is looked for three levels up and then two levels
            ' up, with the first match normalised to a full path. If neither exists a message box
            ' is shown and _appDir stays empty.
            If Utils.debuggerAttached() Then
                If My.Computer.FileSystem.DirectoryExists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\..\app")) Then
                    _appDir = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\..\app")
                    _appDir = System.IO.Path.GetFullPath(_appDir)
                Else
                    If My.Computer.FileSystem.DirectoryExists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\app")) Then
                        _appDir = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\app")
                        _appDir = System.IO.Path.GetFullPath(_appDir)
                    Else
                        MsgBox("Unable to find app directory", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    End If
                End If
            Else
                _appDir = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "app")
            End If

            ' Set True only when a debugger is attached.
            _readFromDisk = Utils.debuggerAttached()

            ' The custom non-client height and the header height both come from HEADER_HEIGHT.
            _customNonClientAreaHeight = HEADER_HEIGHT
            _contentAreaSelector = ".main-content"
            _headerHeight = HEADER_HEIGHT
            ' A debugger always enables F5 refresh.
            _allowF5Refresh = allowF5Refresh OrElse Utils.debuggerAttached()
            ' These window-button settings are CSS class selectors that match elements by class.
            _minimizeButtonSelector = ".eui-win-min"
            _closeButtonSelector = ".eui-win-close"

            _fullScreenButtonSelector = ".eui-win-full"

            _restoreWindowButtonSelector = ".eui-win-restore"

            ' The Chromium cache lives in a cache folder under the AppData root.
            Dim cachePath As String = System.IO.Path.Combine(AppData_root_dir, "cache")

            Dim settings = New CefSettings With {
                .BackgroundColor = If(_useEmbeddedLibrariesAndCSS, Cef.ColorSetARGB(255, 36, 41, 46), Cef.ColorSetARGB(255, 255, 255, 255)),
                .LogSeverity = CefSharp.LogSeverity.Fatal,
                .CachePath = cachePath
            }

            ' Under a debugger the remote debugging port is fixed at 1024; otherwise a port is
            ' drawn from Random.randomRange(1024, 2048) on each start.
            If _allowDevTools Then

                If Utils.debuggerAttached() Then
                    _debuggingPort = 1024
                Else
                    _debuggingPort = Random.randomRange(1024, 2048)
                End If

                settings.RemoteDebuggingPort = _debuggingPort

            End If

            ' Replaces whichever colour the initializer chose above, so Cef.Initialize always
            ' receives white.
            settings.BackgroundColor = CefSharp.Cef.ColorSetARGB(255, 255, 255, 255) ' loading background when off screen.


            ' Clearing happens before Cef.Initialize, while no browser is using the cache.
            If clearCacheOnStartup Then
                clearBrowserCache()
            End If

            ' Command-line switches and custom schemes have to be on the settings object before
            ' Cef.Initialize, which reads them once.
            addCommandLineArgs(settings)

            registerCustomSchemes(settings)

            ' High-DPI support is enabled only when not auto-scaling, and before initialization.
            If _autoScaleUI = False Then
                CefSharp.Cef.EnableHighDPISupport()
            End If

            ' Cef.Initialize may succeed only once per process, so the global flag guards it. The
            ' flag holds the call's result, so a failed initialization leaves it False.
            If Not g_CEFInitialized Then
                g_CEFInitialized = CefSharp.Cef.Initialize(settings)
            End If


            ' The debug browser is created off-screen at about:blank and is later added to the
            ' form at 1 x 1 pixels, further off-screen.
            If _allowDevTools Then

                _browserHeadlessDebug = New ChromiumWebBrowser("about:blank") With {
                    .Dock = Windows.Forms.DockStyle.None,
                    .Top = -4000
                }

            End If

            ' Auto-scaled UIs get wait.html undocked; other UIs get wait_noscale.html docked to
            ' fill the form. Without a wait page the field is Nothing, and the Controls.Add below
            ' is skipped.
            If _showWaitPage Then
                If _autoScaleUI Then
                    _browserWait = New ChromiumWebBrowser("http://dll/wait.html") With {
                 .Dock = Windows.Forms.DockStyle.None
             }
                Else
                    _browserWait = New ChromiumWebBrowser("http://dll/wait_noscale.html") With {
                 .Dock = Windows.Forms.DockStyle.Fill
             }
                End If

            Else
                _browserWait = Nothing
            End If

            ' The splash browser uses this instance as its keyboard handler.
            If Not _supressAUStartUpLogo Then
                _browserSplash = New ChromiumWebBrowser("http://dll/splash.html") With {.Dock = Windows.Forms.DockStyle.Fill, .KeyboardHandler = Me}
            End If

            ' The scraping browser uses this instance as its download handler and is placed at Top
            ' -32000 once added to the form.
            If _enableWebScraping Then
                BrowserScrape = New ChromiumWebBrowser("about:blank") With {
                        .Dock = Windows.Forms.DockStyle.None,
                        .DownloadHandler = Me
                    }
            End If

            ' Saved after the scheme prefix has been added.
            Me._saveStartPage = startPage

            ' This instance serves as every listed CefSharp handler for the main browser, so its
            ' handler methods elsewhere in the class receive the main browser's events.
            _browser = New ChromiumWebBrowser(startPage) With {
                                        .RequestHandler = Me,
                                        .RenderProcessMessageHandler = Me,
                                        .KeyboardHandler = Me,
                                        .MenuHandler = Me,
                                        .DisplayHandler = Me,
                                        .LoadHandler = Me,
                                        .LifeSpanHandler = Me
                                    }

            _browser.BrowserSettings.StandardFontFamily = "Lato, sans-serif"
            _browser.BrowserSettings.SerifFontFamily = "Lato, sans-serif"
            _browser.BrowserSettings.SansSerifFontFamily = "Lato, sans-serif"

            ' Initialisation of the main browser is reported through IsBrowserInitializedChanged.
            AddHandler _browser.IsBrowserInitializedChanged, AddressOf IsBrowserInitializedChanged

            _appForm.Controls.Add(_browser)
            ' Docking is None, so the main browser's size and position must be set elsewhere.
            _browser.Dock = Windows.Forms.DockStyle.None

            If _showWaitPage Then _appForm.Controls.Add(_browserWait)
            If Not _browserSplash Is Nothing Then _appForm.Controls.Add(_browserSplash)
            If _allowDevTools AndAlso Not _browserHeadlessDebug Is Nothing Then
                _appForm.Controls.Add(_browserHeadlessDebug)
                _browserHeadlessDebug.Width = 1
                _browserHeadlessDebug.Height = 1
                _browserHeadlessDebug.Top = -7000

            End If

            If _enableWebScraping Then
                _appForm.Controls.Add(BrowserScrape)
                BrowserScrape.Top = -32000
            End If
            ' Sound files are read from app\sound beside the executable, even under a debugger,
            ' where _appDir points elsewhere.
            Audio.setBaseAudioDir(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "app\sound"))

            ' Reached only when every step above has completed without an exception.
            _webUI_Initialized = True


        Catch ex As Exception
            ' "Microsoft.VisualBasic." and ".vb" are stripped from the stack trace before it is
            ' shown. The exception is not rethrown, so the caller gets a partly built instance
            ' with _webUI_Initialized False.
            Dim stkTrace = ex.StackTrace.Replace("Microsoft.VisualBasic.", "").Replace(".vb", "")
            _webUI_Initialized = False
            MessageBox.Show($"Fatal Error Initializing Engine: {vbCrLf}:{ex.Message}{vbCrLf}{vbCrLf}Stack Trace:{vbCrLf}{stkTrace}", "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try

    End Sub


#End Region

End Class
