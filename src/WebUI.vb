' Holds the shared state of a partial class that embeds Chromium browsers in a Windows Forms host
' and answers CefSharp's browser, load, display, keyboard, menu, download and lifespan callbacks.
' The fields cover page modals, screen and resolution tracking, splash and wait browsers, Steam
' flags and the public events the class raises. internalInit is the start-up path: it stores the
' host form and sets JSON serializer defaults. It then opens the metadata and settings databases,
' checks that the fixed resolution is supported, and only then builds the scheme handler factory.
' initSettingDB must run before openSettingsDB, since it is what creates settings.db and its
' schema on first use.
Imports System.IO
Imports System.Text
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports CefSharp
Imports CefSharp.WinForms

Partial Public Class WebUI : Implements IRenderProcessMessageHandler, IKeyboardHandler, IContextMenuHandler, IRequestHandler, IDisplayHandler, IDisposable, IBrowserProcessHandler, ILoadHandler, ILifeSpanHandler, IDownloadHandler

    ''' <summary>
    ''' The modal currently shown, kept apart from _dicPageModals, which holds every registered
    ''' modal by name.
    ''' </summary>
    Friend _activePageModal As PageModalData
    ''' <summary>
    ''' Modals are keyed by name in any case. A second modal added under the same key cannot sit beside the
    ''' first.
    ''' </summary>
    Friend _dicPageModals As New ConcurrentDictionary(Of String, PageModalData)(StringComparer.OrdinalIgnoreCase)
    Friend _pageModalIsVisible As Boolean
    Friend _findForm As frmFind

    ''' <summary>
    ''' Each helper here that uses New is built with every WebUI instance and handed to callers as a
    ''' public field.
    ''' </summary>
    Public Audio As New MiscUtils.Audio
    Private _audioInternal As New MiscUtils.Audio(True)
    Public Compression As New MiscUtils.Compression
    Public DOMAnimation As New MiscUtils.DOMAnimation
    Public InMemoryTempDB As Au.DataAccess.SQLite
    Public MemDB As Au.DataAccess.SQLite
    Public JSON As New MiscUtils.JSONUtils
    Public OS As New MiscUtils.OSUtils
    Public Random As New MiscUtils.RandomGen
    Public Speech As New MiscUtils.Speech
    ''' <summary>
    ''' Unlike its neighbours, it is not constructed here, so it stays Nothing until something
    ''' assigns it.
    ''' </summary>
    Public Registry As MiscUtils.RegistryUtils
    Public Resources As New MiscUtils.ResourceUtils
    Public Internet As New MiscUtils.Internet


    Private _scraperTop As Integer
    Friend _browserWidth As Integer
    Friend _browserHeight As Integer
    Friend _noUIFramework As Boolean

    Private _debuggingPort As Integer

    Private _rezChanged As Boolean

    Friend _ctrlKeyDown As Boolean

    Dim _activeScreen As Screen
    Dim _screenLastClosedOn As Screen

    ''' <summary>
    ''' Both are typed Object, so they start as Nothing rather than False.
    ''' </summary>
    Dim _systemWarningStripIsVisible,
        _showedRezWarningOnce As Object


    Private _userDismissedRezWarning As Boolean


    Private _screenLaunchedOn As Screen


    Public page_attribute_fullscreen,
           page_attribute_add_to_history,
           page_attribute_disable_nav As Boolean

    Friend _webViewIsVisible As Boolean,
           _webViewSaveBackButtonState As Boolean,
           _btnBackEnabled As Boolean

    Dim _webViewDefaultDimensions As Boolean
    Dim _webViewOriginalCoords As Rectangle

    ' The title bar's height: SchemeCLR builds the title bar's rectangle 40 high.
    Public HEADER_HEIGHT As Integer = 40

    Private Const LAUNCH_SENTINEL_FILE As String = "launched.dat"
    Private Const CLEAR_SETTINGS_SENTINEL_FILE As String = "clear_settings.dat"

    Dim _hostForm_CloseCompleted As Boolean
    Private _drawShadow As Boolean

    Public Const AU_PRELOAD_URL As String = "tmp://au_preload_160.html"

    Private _saveStartPage As String
    Private _playGameLoopAnimation As Boolean

    Private _enableWebScraping As Boolean


    Friend _waitSpinnerOverlayOpacity As Double

    Friend _playTransitionSound As Boolean
    Friend _transitionSoundResourceName As String

    Friend _showWaitPage As Boolean

    Dim _initialLoad As Boolean

    Private _desktopResolutionMatchesLastRun As Boolean

    Dim _compatibleResolutions As List(Of AuResolution)
    Dim _currentRezIdx As Integer
    Dim _lastLaunchRezIdx As Integer

    ''' <summary>
    ''' Being ReadOnly, this can be set only in its declaration or a constructor; otherwise it keeps
    ''' False. The same holds for the other ReadOnly Boolean and Integer fields in this class.
    ''' </summary>
    Private ReadOnly _handledHostResize As Boolean


    Friend AjaxUtils As New MiscUtils.AjaxUtils

    Public g_AppDataDir As String

    Friend _useEmbeddedLibrariesAndCSS As Boolean

    Public SteamAPI_Initialized, Steam_RestartRequired As Boolean
    Public SteamAppId As UInteger
    Public UsingSteam, SteamAppValid As Boolean

    Friend showDevToolsOnPageLoad As Boolean

    Dim _instanceID As String

    Friend _initialFormActivateComplete As Boolean

    Friend _UIStyle As EUIStyles

    Private ReadOnly _allowDevTools As Boolean

    Friend _allowResizeInNonScaledMode As Boolean

    Dim _lastformX, _lastformY As Integer
    Dim _repositionForm As Point


    Dim _browserSplashShown As Boolean
    Private ReadOnly _cancelSplash,
        _letterBoxInWindowedModeHighestRez As Boolean

    Dim _splash_zoomDelta As Decimal
    ''' <summary>
    ''' Starts at -1, which lies outside the range of any list index.
    ''' </summary>
    Dim _saveRezForRestore As Integer = -1


    Friend declarativeSettings As DeclarativeSettings

    Friend loadedPageAtLeastOnce As Boolean

    ''' <summary>
    ''' A concurrent dictionary, so it can be read and written from the UI thread and CefSharp's own
    ''' threads without extra locking.
    ''' </summary>
    Private ReadOnly _dicUnbindJSObjects As New ConcurrentDictionary(Of String, Boolean)
    Public UIScale As Double

    ' The engine draws its own title bar.
    Friend _customWindowChrome As Boolean = True

    ''' <summary>
    ''' ReadOnly and without initialisers, so they stay 0 unless a constructor sets them.
    ''' </summary>
    Friend Readonly _targetFixedResolutionWidth,
                   _targetFixedResolutionHeight As Integer


    Dim _browserScaleFactor As Decimal

    Dim _commandLineScaleFactor As Decimal

    Dim _metabase As Au.DataAccess.SQLite

    Friend fx As Boolean

    Friend _AJAXResponder As IAJAXResponder


    Dim _firstLoadComplete As Boolean

    Friend _q As Specialized.NameValueCollection

    Private _deferPending As Integer


    Private _hostForm_Closing_Flag As Boolean

    Private Readonly _webUI_Initialized As Boolean
    Friend _cutsceneMode,
           _fullPageMode As Boolean

    Friend _cutsceneCompleteURL As String = "",
           _cutsceneSound As String = ""

    Dim _debuggerProcess As Process

    Public Delegate Sub ChannelMessageReceivedEventHandler(message As String)
    Public Delegate Sub OnLoadEndEventHandler()
    Public Delegate Sub LoadingStateChangedEventHandler(complete As Boolean)
    Public Delegate Sub MouseMoveEventHandler(x As Integer, y As Integer)
    Public Delegate Sub UserCanceledProcessEventHandler()
    Public Delegate Sub BrowserInitializedEventHandler()
    Public Delegate Sub JavascriptContextCreatedEventHandler()
    ''' <summary>Code for runOnUIThread.</summary>
    Public Delegate Sub invokeUIThread()
    ''' <summary>Code for runOnUIThreadSync; its result reaches the caller from another thread.</summary>
    Public Delegate Function invokeUIThreadSync() As Object
    ''' <summary>Code for execDefer, which hands it execDefer's args.</summary>
    Public Delegate Sub deferExecDelegate(args As Object)
    ''' <summary>Called when an element that registerClickHandler's selector matches is clicked.</summary>
    Public Delegate Sub clickHandler(id As String, webui As WebUI, elementId As String, attribs As Dictionary(Of String, Object))

    Public Event ChannelMessageReceived As ChannelMessageReceivedEventHandler

    Public Event OnLoadEnd As OnLoadEndEventHandler

    Public Event LoadingStateChanged As LoadingStateChangedEventHandler

    Public Event MouseMove As MouseMoveEventHandler

    Public Event UserCanceledProcess As UserCanceledProcessEventHandler

    Public Event BrowserInitialized As BrowserInitializedEventHandler

    Public UIDisabled, NAVDisabled As Boolean

    Dim _lastPageWasExternal As Boolean

    Private WithEvents _da As Au.DataAccess.SQLite

    Public Event JavascriptContextCreated As JavascriptContextCreatedEventHandler
    Public WithEvents _appForm As EUIAppForm

    Private ReadOnly _browser As ChromiumWebBrowser

    Public WithEvents BrowserScrape As ChromiumWebBrowser

    Dim _IBrowser As IBrowser

    Friend WithEvents _browserSplash As ChromiumWebBrowser
    Friend WithEvents _browserWait As ChromiumWebBrowser

    Private WithEvents _browserHeadlessDebug As ChromiumWebBrowser

    Private WithEvents _repo As CefSharp.Internals.JavascriptObjectRepository

    Private ReadOnly _readFromDisk As Boolean
    Dim _activeHandler As IPageHandler

    Private _activeHandlerBasePageHandler As BasePageHandler

    Private WithEvents _subclassBrowser As MiscUtils.Subclass

    Public inputFieldHasFocus As Boolean

    Dim _down As Boolean
    Dim _dragging As Boolean

    Dim _mouseDownPoint As Point

    Private ReadOnly _lastLButtonUp As Integer


    Dim _addToHistory_State As Object


    ''' <summary>
    ''' Auto-scaling is on by default. The 1280 by 720 minimum below matters only when it is turned
    ''' off.
    ''' </summary>
    Friend _autoScaleUI As Boolean = True,
           _auto_scale_to_largest_possible_size As Boolean = True
    Friend _min_width_when_not_auto_scaled As Integer = 1280,
           _min_height_when_not_auto_scaled As Integer = 720

    ''' <summary>
    ''' The Win32 extended window style value for a window that lets mouse clicks pass through to
    ''' what lies beneath it.
    ''' </summary>
    Const WS_EX_TRANSPARENT As Integer = &H20


    Public Event RezChanged As RezChangedEventHandler


    ''' <summary>
    ''' Standard IDisposable pattern flag that keeps cleanup from running twice.
    ''' </summary>
    Dim disposedValue As Boolean


    Public Sub internalInit(host As Form)
        ' Stored in a module-level global, so code outside this class can reach the host form.
        ModGlobals.g_HostForm = host

        ' PreserveReferencesHandling.None writes no $id or $ref markers, so repeated objects are
        ' serialised in full each time. Indented adds line breaks for readability.
        Dim jsonSettings As New JsonSerializerSettings With {.PreserveReferencesHandling = PreserveReferencesHandling.None, .Formatting = Formatting.Indented}
        JSON.SetDefaultSerialzerSettings(jsonSettings)

        Dim metaDBPath As String = Path.Combine(AppData_root_dir, "meta.db")

        ' Copies the embedded meta.db only when no file exists yet, so an existing database under
        ' AppData_root_dir is never overwritten.
        If Not My.Computer.FileSystem.FileExists(metaDBPath) Then
            Utils.extractBinaryResource(Utils.ResourceAssembly.ra_Executing, "meta.db", metaDBPath, True)
        End If

        _metabase = New Au.DataAccess.SQLite(metaDBPath, "", True)

        ' The order matters: initSettingDB creates settings.db and its table before openSettingsDB
        ' uses it. Graphics information is gathered before initFixedRezSupport, which runs next.
        initSettingDB()
        openSettingsDB()
        initGFXInfo()

        ' When the target resolution is unsupported, the user is told, and the form and
        ' application are closed. Environment.Exit(0) then ends the process at once with exit code
        ' 0, so the factory below is never built.
        If Not initFixedRezSupport() Then
            MsgBox(String.Format("Resolution {0} is not supported on this PC", getNameForCommonRez(_resolutionTarget)), MyAppName(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            _appForm.Close()
            Application.Exit()
            Environment.Exit(0)
        End If

        ' Built last and given this instance, so it is created only after the databases are open
        ' and the resolution check has passed.
        _factory = New ElectricSchemeHandlerFactory(Me)
    End Sub

    ''' <summary>
    ''' Opens settings.db, or creates it on first run, as a key/value store.
    ''' </summary>
    Private Sub initSettingDB()
        Dim settingsDBPath As String = Path.Combine(AppData_root_dir, "settings.db")

        ' Assigned to the WithEvents field _da, so the database object's events reach any Handles
        ' clauses in this class.
        _da = New Au.DataAccess.SQLite(settingsDBPath)

        ' The schema is created only when the file is new; an existing file's tables are used as
        ' they are. The value column has no declared type, so SQLite accepts any kind of value in
        ' it. The unique index allows one row per key, so inserting a key that already exists
        ' fails.
        If _da.CreatedNewDatabaseFile Then
            _da.executeSQL("create table settings (key text, value)", Nothing)
            _da.executeSQL("create unique index ix_key on settings (key)", Nothing)
        End If
    End Sub

End Class
