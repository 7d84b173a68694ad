' Reacts to the embedded Chromium browser's loading events and prepares each finished page. It
' also sizes the host form at startup and offers navigation, focus, message-pump and message-box
' helpers. The first load is a preload page written by writePreloadPage; when it finishes,
' OnLoadingStateChange moves the browser off screen and navigates to the saved start page. A later
' load that completes while _loadingBrandNewPage is False is treated as an in-page anchor change
' and passed to the active handler. Any other completed load runs full page setup: scaling, menus,
' query parameters, handler, include and modal callbacks, then showing the page. openSettingsDB
' decides from saved settings whether the desktop matches the last run, and initialFormActivate
' uses that flag and _screenLastClosedOn to either restore the saved window or choose a fresh
' size.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports CefSharp
Imports CefSharp.Enums
Imports CefSharp.ModelBinding
Imports CefSharp.WinForms
Imports Dapper
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Formatting = Newtonsoft.Json.Formatting

Partial Public Class WebUI
    Implements IKeyboardHandler
    Implements IRequestHandler
    Implements IRenderProcessMessageHandler
    Implements ILifeSpanHandler
    Implements IDisplayHandler
    Implements IBrowserProcessHandler
    Implements IContextMenuHandler
    Implements IDownloadHandler
    Implements ILoadHandler
    Implements IDisposable

    ''' <summary>
    ''' CefSharp calls this both when loading starts and when it ends. Each call first clears
    ''' _pageModalIsVisible and recomputes _pageLoadComplete. It then takes one of three paths: the
    ''' preload page, an anchor change on an already loaded page, or full setup of a newly loaded
    ''' page.
    ''' </summary>
    Public Sub OnLoadingStateChange(ByVal chromiumWebBrowser As IWebBrowser, ByVal loadingStateChangedArgs As LoadingStateChangedEventArgs) Implements ILoadHandler.OnLoadingStateChange
        Dim queryString As String
        Dim modalColor As String
        ' Set only on the first completed page load when _showDevToolsOnStartUp is on; it queues
        ' ShowDevTools at the end of the method.
        Dim page_attribute_show_dev_tools_in_debug As Boolean = False
        Dim classAnchor As String

        _pageModalIsVisible = False
        ' A loading-start event gives False here, as does a finished load with an empty main-frame
        ' URL, so the setup blocks below are skipped for those events.
        _pageLoadComplete = Not loadingStateChangedArgs.IsLoading AndAlso loadingStateChangedArgs.Browser.MainFrame.Url.Length <> 0

        ' The URL is lower-cased, so the preload check ignores case. Once the preload page
        ' finishes, the browser is parked far off screen at Top -32000 and the saved start page is
        ' opened without adding to history.
        If loadingStateChangedArgs.Browser.MainFrame.Url.ToLower.StartsWith("tmp://au_preload") Then
            'This is the preload file
            If _pageLoadComplete Then
                runOnUIThread(Sub()
                                  _browser.Top = -32000
                                  Me.GoToPage(_saveStartPage, False)
                              End Sub)
            End If
        Else

            ' The full-setup path sets _loadingBrandNewPage back to False once a page has loaded.
            ' A second completed event with no new navigation in between therefore lands here.
            If _pageLoadComplete AndAlso Not _loadingBrandNewPage Then

                'Check for an anchor challenge
                _loadingBrandNewPage = True

                ' The flag is reset only when a BasePageHandler takes the fragment. Otherwise it
                ' stays True, and the next completed event runs full page setup.
                If _activeHandler IsNot Nothing AndAlso TypeOf _activeHandler Is BasePageHandler Then
                    Dim u As New Uri(loadingStateChangedArgs.Browser.MainFrame.Url)
                    ' Uri.Fragment keeps the leading '#', for example "#scores", and is an empty
                    ' string when the URL has none.
                    classAnchor = u.Fragment
                    DirectCast(_activeHandler, BasePageHandler).HashAnchorClick(classAnchor)
                    _loadingBrandNewPage = False
                    Exit Sub
                End If
            Else

                ' Theme colours are re-applied on every event in this branch, including
                ' loading-start events, before anything checks whether the load is complete.
                adjustFormForCssThemeColors(g_HostForm, False)

                If _pageLoadComplete Then

                    updateUIWithCurrentResolution(False, False)

                    _playGameLoopAnimation = True

                    'See if there are any messages queued to display
                    showPendingConsoleMessages()

                    ' Secure external pages are only shown; no setup runs. _loadingBrandNewPage is
                    ' not reset and LoadingStateChanged is not raised for them.
                    If loadingStateChangedArgs.Browser.MainFrame.Url.StartsWith("https://") Then
                        Me.showBrowser()
                        Exit Sub
                    End If

                    ' Clearing the flag here makes the next completed event with no new navigation
                    ' go to the anchor branch above.
                    _loadingBrandNewPage = False

                    ' The injected snippets call jQuery's $, so they assume the page loaded
                    ' jQuery.
                    If _allowHamburgerMenu = False Then
                        executeJavaScript("$('.sidebar-menu').hide()")
                        executeJavaScript("$('.eui-sidebar-menu').hide()")
                    End If

                    If _allowF5Refresh = False Then
                        executeJavaScript("$('.refresh-wrapper').hide()")
                    End If

                    setGlobalJSVars()

                    If _autoScaleUI = False Then
                        executeJavaScript("$('.main-content').addClass('no-scale')")
                    End If

                    ' Unscaled pages get a computed height. Scaled pages are pinned to the target
                    ' resolution; for example, a target of 1920x1080 sets height '1080px' and
                    ' width '1920px'.
                    If _autoScaleUI = False Then
                        setMainContentHeightNoScale()
                    Else
                        'Force the scale of the main-content
                        executeJavaScript($"$('.main-content').css('height', '{_targetFixedResolutionHeight}px')")
                        executeJavaScript($"$('.main-content').css('width', '{_targetFixedResolutionWidth}px')")
                    End If

                    ' The maximize buttons are hidden when either the app setting or the current
                    ' resolution forbids maximizing.
                    If allowmaximize = False OrElse rezAllowsMaximize = False Then
                        executeJavaScript("$('.eui-win-full').hide()")
                        executeJavaScript("$('.eui-win-full-user').hide()")
                    End If

                    If _showDevToolsOnStartUp AndAlso loadedPageAtLeastOnce = False Then
                        page_attribute_show_dev_tools_in_debug = True
                    End If

                    loadedPageAtLeastOnce = True

                    'Startup the page handler if there is one
                    'If there is no handler and the URL starts with CLR, start the default page handler

                    If _activeHandler Is Nothing Then

                        ' This checks the stored _url, not the browser address. Pages served
                        ' through the clr or eui schemes get a DefaultPageHandler. On this event
                        ' only the JS flag is set; none of the OnLoadEnd work in the Else branch
                        ' runs.
                        If _url.ToLower.StartsWith("http://clr") OrElse _url.ToLower.StartsWith("clr://") OrElse
                            _url.ToLower.StartsWith("http://eui") OrElse _url.ToLower.StartsWith("eui://") Then

                            _activeHandler = New DefaultPageHandler()

                            executeJavaScript("if (typeof _e !== 'undefined') {_e.usingDefaultPageHandler = true}")
                        Else
                            ' A non-http URL with no handler is reported to the user. Every URL
                            ' reaching this branch is then marked external and given a translucent
                            ' banner showing the browser address.
                            If Not _url.ToLower.StartsWith("http") AndAlso Not _url.ToLower.StartsWith("https") Then
                                MsgBox("No IPageHandler Class found for this page!")
                            End If
                            _lastPageWasExternal = True
                            ' insertAdjacentHTML with 'beforebegin' puts the banner just before
                            ' the body element.
                            executeJavaScript($"var b = document.getElementsByTagName('body')[0];b.insertAdjacentHTML('beforebegin', ""<div style='opacity:.25;height:30px;background-color:black;color:white;width:100%'>External Website:&nbsp;{_browser.Address}</div>"");")
                            showBrowser()
                        End If
                    Else
                        executeJavaScript("if (typeof _e !== 'undefined') {_e.usingDefaultPageHandler = false}")

                        If _activeHandler IsNot Nothing Then

                            'Inform the master page that we are leaving the
                            'current page so they can fire an OnExit() event
                            If Not Me.alwaysShowBrowserOnPageLoad Then
                                doAboutToLeavePage()
                            End If
                            updateTitleBarIcons()

                            'Last ditch effort to add any query
                            'parameters to any page, this block should
                            'always get page query-string params
                            _q = New Specialized.NameValueCollection
                            ' _q is rebuilt on every full load and is never Nothing. If the URL
                            ' yields "id=5", _q maps id to "5"; with no query string it stays an
                            ' empty collection.
                            queryString = getQueryStringFromURL(_browser.Address)
                            If queryString.Length > 0 Then
                                _q = HttpUtility.ParseQueryString(queryString)
                            End If

                            If _modalMode Then
                                modalColor = readThemeVariable("modal-chrome")
                                css("#mnuMainContainer", "background-color", modalColor, True)
                                css(".eui-titlebar", "opacity", "1", True)
                                css(".eui-titlebar", "color", "white", True)
                            End If

                            ' The order matters here. The cutscene class is added while elements
                            ' still match ".eui-page". Its padding is then set through the new
                            ' class, and only after that is the old class removed. Removing it
                            ' first would leave no selector to find the elements.
                            If _cutsceneMode OrElse _fullPageMode Then
                                hideElement(".eui-titlebar", True)
                                addClass(".eui-page", "eui-page-cutscene")
                                css(".eui-page-cutscene", "padding-top", "0px", True)
                                removeClass(".eui-page-cutscene", "eui-page")

                                css(".main-content", "top", "100px !important", True)
                                css(".eui-main-content", "top", "100px !important", True)
                            End If

                            updateBackButton(False)

                            ' The page reads window._euiScrollPos to restore its scroll offset.
                            ' The field is then zeroed, so only the next load uses it and later
                            ' loads start at 0.
                            If _setScrollPosOnLoadEnd > 0 Then
                                executeJavaScript($"window._euiScrollPos = {_setScrollPosOnLoadEnd};")
                            Else
                                executeJavaScript("window._euiScrollPos = 0;")
                            End If

                            _setScrollPosOnLoadEnd = 0

                            ' OnLoadEnd is raised here, before the handler callbacks, which are
                            ' queued onto the UI thread below.
                            RaiseEvent OnLoadEnd()

                            If Not _modalMode AndAlso _appName.Length > 0 Then
                                setCenterWindowRegion($"{_appName}</b>")
                            End If

                            If _disableUIOnLoad Then
                                disableUI()
                            End If

                            ' UI-thread work in a fixed order: master page first, then the page
                            ' handler, frame-loop hooks, include handlers, modals, layout, and
                            ' finally showing the browser or removing the splash. fireOnShow may
                            ' be queued twice, once for the master page and once for the page.
                            runOnUIThread(
                                Sub()
                                    If hasMasterPage AndAlso masterPageHandler IsNot Nothing Then
                                        masterPageHandler.OnLoadEnd(Me, _q)
                                        fireOnShow()
                                    End If

                                    ' A cutscene sound is played from disk if it exists there and
                                    ' otherwise from embedded resources; the returned channel is
                                    ' kept in _cutsceneAudioChannel.
                                    If _cutsceneMode AndAlso _cutsceneSound.Length > 0 Then
                                        If Audio.AudioFileIsOnDisk(_cutsceneSound) Then
                                            _cutsceneAudioChannel = Audio.play(_cutsceneSound, False)
                                        Else
                                            _cutsceneAudioChannel = Audio.playFromResource(_cutsceneSound, False)
                                        End If
                                    End If

                                    _activeHandler.OnLoadEnd(Me, _q)
                                    fireOnShow()

                                    If _activeHandlerBasePageHandler IsNot Nothing AndAlso _activeHandlerBasePageHandler.UseRequestAnimationFrameCallback(Me) Then
                                        ' Starts a requestAnimationFrame loop that calls back into
                                        ' .NET through _webUI.RequestAnimationFrame on every
                                        ' frame. The current request id is kept in _e.rafRequest.
                                        Dim performAnimationCode As String = "
                                    _e.rafRequest = null

                                    const performAnimation = (timeStamp) => {
                                        _e.rafRequest = requestAnimationFrame(performAnimation)
                                        _webUI.RequestAnimationFrame(timeStamp)
                                    }

                                    requestAnimationFrame(performAnimation)
                                "
                                        executeJavaScript(performAnimationCode)
                                    End If

                                    If _activeHandlerBasePageHandler IsNot Nothing AndAlso _activeHandlerBasePageHandler.UseGameLoop30FPS(Me) Then
                                        executeJavaScript("_e.gameLoop30.start()")
                                    End If

                                    If _activeHandlerBasePageHandler IsNot Nothing AndAlso _activeHandlerBasePageHandler.UseGameLoop60FPS(Me) Then
                                        executeJavaScript("_e.gameLoop60.start()")
                                    End If

                                    'Call the OnLoadEnd of each included file
                                    For Each kv As KeyValuePair(Of String, IPageIncludeHandler) In _dicIncludeHandlers
                                        Dim q As New Specialized.NameValueCollection
                                        If Not kv.Key.ToLower.EndsWith(".vb") AndAlso Not kv.Key.ToLower.EndsWith(".cs") Then
                                            Dim qs As String = getQueryStringFromURL(kv.Key)
                                            If qs.Length > 0 Then
                                                q = HttpUtility.ParseQueryString(qs)
                                            End If
                                        End If

                                        If TypeOf kv.Value Is BaseIncludeHandler Then
                                            DirectCast(kv.Value, BaseIncludeHandler).OnLoadEnd(Me, q)
                                        Else
                                            kv.Value.OnLoadEnd(Me, q)
                                        End If
                                    Next

                                    ' Each registered modal that has an IPageModal is told the
                                    ' host page finished loading and which handler is active.
                                    For Each kv2 In _dicPageModals
                                        If kv2.Value.IPageModal IsNot Nothing Then
                                            kv2.Value.IPageModal.OnHostPageLoad(Me, _activeHandler)
                                        End If
                                    Next

                                    ' Cutscene and full-page modes already adjusted their layout
                                    ' above. For other pages, an unscaled page has its content
                                    ' offset by the header height, for example 60 becomes '60px'.
                                    ' A fullscreen page is pinned to the top with no bottom
                                    ' padding and no centre region.
                                    If Not _fullPageMode AndAlso
                                        Not _cutsceneMode Then

                                        If Not page_attribute_fullscreen Then

                                            If Not _autoScaleUI Then
                                                css(_contentAreaSelector, "top", $"{_headerHeight}px", True)
                                            End If
                                        Else
                                            css(_contentAreaSelector, "top", $"{0}px !important", True)
                                            css(_contentAreaSelector, "padding-bottom", $"{0}px !important", True)

                                            hideElement(".eui-center-window-region", True)
                                        End If

                                    End If

                                    ' With the startup logo suppressed, the browser is shown at
                                    ' once. The exception is a BasePageHandler whose
                                    ' AutoShowPageOnLoad is False, which leaves showing to the
                                    ' page. Otherwise, splash removal is deferred.
                                    If _supressAUStartUpLogo Then
                                        If _activeHandler IsNot Nothing AndAlso TypeOf _activeHandler Is BasePageHandler Then
                                            If DirectCast(_activeHandler, BasePageHandler).AutoShowPageOnLoad Then
                                                showBrowser()
                                            End If
                                        Else
                                            showBrowser()
                                        End If
                                    Else
                                        execDefer(Sub()
                                                      initializeUIRemoveSplash()
                                                  End Sub, 1, Nothing)
                                    End If

                                End Sub)

                            ' This runs on the calling thread, so it may take effect before the
                            ' queued UI-thread block above runs.
                            _lastPageWasExternal = False

                            If _modalMode Then
                                disableModal()
                            End If

                            If _cutsceneMode OrElse _fullPageMode OrElse _modalMode Then
                                hideElement(".eui-master-page-element", True)
                            End If
                            applyPageAttributes()

                            ' The flag is cleared before Reload(True), which bypasses the cache.
                            ' The reload's own completion event therefore does not trigger another
                            ' reload.
                            If _forceReloadOnNav Then
                                _forceReloadOnNav = False
                                _browser.Reload(True)
                            End If

                        End If
                    End If

                    ' Runs once on the next completed non-https load, then is cleared.
                    If _executeCodeOnLoadEnd.Length > 0 Then
                        executeJavaScript(_executeCodeOnLoadEnd)
                        _executeCodeOnLoadEnd = ""
                    End If

                    _firstLoadComplete = True

                    If page_attribute_show_dev_tools_in_debug Then
                        execDefer(Sub()
                                      ShowDevTools()
                                  End Sub, 70, Nothing)
                    End If
                End If

                ' Raised for both loading-start and completion events in the non-preload path,
                ' except where the method exits early.
                RaiseEvent LoadingStateChanged(_pageLoadComplete)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Defers showWebUI through execDefer instead of calling it directly from the load callbacks.
    ''' </summary>
    Private Sub fireOnShow()
        execDefer(Sub()
                      showWebUI()
                  End Sub, 1, Nothing)
    End Sub

    Private Sub writePreloadPage()

        Dim preloadFile As String = Path.Combine(AppData_temp_dir, AU_PRELOAD_URL.Replace("tmp://", ""))

        'Write the dummy page
        Dim head As String = readLocalTextResource("inject_head.html", False)
        Dim headProcessor As New SchemeCLR(Nothing, Me)
        ' The head fragment goes through the same SchemeCLR post-processing as served pages before
        ' it is put into the template markers.
        head = headProcessor.doHeadPostProcessing(head)

        Dim body As String = readLocalTextResource("inject_body.html", False)
        Dim template As String = readLocalTextResource("preload.html", False)
        template = template.Replace("/*||HEAD||*/", head)
        template = template.Replace("/*||BODY||*/", body)
        ' Passing False overwrites any earlier preload file instead of appending to it.
        My.Computer.FileSystem.WriteAllText(preloadFile, template, False)
    End Sub

    ''' <summary>
    ''' Runs once the browser control is ready. It caches the native browser and the JS object
    ''' repository, then walks the host window's children through EnumWindow.
    ''' </summary>
    Private Sub IsBrowserInitializedChanged(sender As Object, e As EventArgs)

        _IBrowser = _browser.GetBrowser
        _browserInitialized = True

        _repo = _browser.JavascriptObjectRepository

        'Perform the following outside of UIThread
        WinAPI.EnumChildWindows(Me._browser.GetBrowserHost.GetWindowHandle, AddressOf EnumWindow, IntPtr.Zero)

        ' The subclass hook is installed only if the enumeration recorded a non-zero handle in
        ' _browserHwnd.
        If _browserHwnd <> IntPtr.Zero Then
            _subclassBrowser = New MiscUtils.Subclass(_browserHwnd) With {.SubClass = True}
        End If

    End Sub

    ''' <summary>
    ''' NAVDisabled is kept equal to the disable-nav attribute, so a page that declares navigation
    ''' disabled starts with it disabled.
    ''' </summary>
    Friend Sub SetDeclarativePageState(Optional ByVal page_attribute_fullscreen As Boolean = False,
                                       Optional ByVal page_attribute_add_to_history As Boolean = True,
                                       Optional ByVal page_attribute_disable_nav As Boolean = False)
        Me.page_attribute_add_to_history = page_attribute_add_to_history
        Me.page_attribute_fullscreen = page_attribute_fullscreen
        Me.page_attribute_disable_nav = page_attribute_disable_nav
        NAVDisabled = Me.page_attribute_disable_nav
    End Sub

    Friend Function getExtensionLinkTags()

        'Iterate all *.js files in the extension dir adding
        'them to the html header
        _dicExtScripts.Clear()
        Dim sb As New Text.StringBuilder
        Dim extDir As String = g_WebUI.AppData_extensions_dir
        Dim fileList As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(extDir, FileIO.SearchOption.SearchTopLevelOnly, {"*.js"})
        Dim fi As IO.FileInfo

        If fileList IsNot Nothing AndAlso fileList.Count > 0 Then
            For Each extFile As String In fileList
                ' Pauses 10 ms per file, so five scripts add about 50 ms.
                Threading.Thread.Sleep(10)
                Dim fileContentsScript As String = My.Computer.FileSystem.ReadAllText(extFile)
                fi = My.Computer.FileSystem.GetFileInfo(extFile)
                _dicExtScripts.Add($"aus://{fi.Name}", fileContentsScript)
                sb.Append($"<!-- Injected by Au scripting engine -->{vbCrLf}")
                sb.Append($"<script type='text/javascript' src='aus://{fi.Name}'></script>{vbCrLf}")
            Next
        End If
        Return sb.ToString

    End Function

    Friend Sub FormActivate()

        ' Focus is moved only after a page has loaded with a handler; any exception from Focus is
        ' ignored.
        If loadedPageAtLeastOnce AndAlso _activeHandler IsNot Nothing Then

            Try
                _browser.Focus()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Friend Sub initialFormActivate()

        Dim requestRezIdx As Integer = -1

        ' The restore path needs both a desktop that matches the last run, as set by
        ' openSettingsDB, and a saved resolution index. Otherwise the first-run sizing below runs.
        If _desktopResolutionMatchesLastRun AndAlso getSetting("_currentRezIdx", -1) <> -1 Then

            'Last run process

            _repositionForm = New Point(CInt(getSetting("win_left", -1)), CInt(getSetting("win_top", -1)))
            updateUIWithCurrentResolution(False, False)
            _appForm.Location = _repositionForm

            ' Border style depends on the mode: unscaled and non-resizable gives None, unscaled
            ' and resizable gives FixedDialog, and scaled gives FixedSingle.
            If _autoScaleUI = False AndAlso _allowResizeInNonScaledMode = False Then
                _appForm.FormBorderStyle = FormBorderStyle.None
            ElseIf _autoScaleUI = False AndAlso _allowResizeInNonScaledMode Then
                _appForm.FormBorderStyle = FormBorderStyle.FixedDialog
            Else
                _appForm.FormBorderStyle = FormBorderStyle.FixedSingle
            End If
            If Not _autoScaleUI Then restoreFormPositionNonScaledUI()

            If getSetting("force_center_on_screen", 0) = 1 Then
                CenterForm(_appForm)
            End If

            _initialFormActivateComplete = True
            Exit Sub
        Else
            'First run process
            'Determine the largest perfect exact max height size or
            'determine the largest perfect exact fit width size

            Dim r As (r As AuResolution, index As Integer) = getPerfectFitMaximized()

            ' When the native target size applies, this maximized fit is skipped and the block at
            ' the end of this path decides the size instead.
            If r.r IsNot Nothing AndAlso nativeSizeRequestedAndFits() = False Then
                _appForm.Width = r.r.w
                _appForm.Height = r.r.h
                _currentRezIdx = r.r.index
            End If

            ' The windowed best fit is tried only when no maximized perfect fit exists, and it
            ' centres the form.
            If r.r Is Nothing Then

                r = getBestFitWindowed()
                If r.r IsNot Nothing AndAlso nativeSizeRequestedAndFits() = False Then
                    _appForm.Width = r.r.w
                    _appForm.Height = r.r.h
                    _currentRezIdx = r.r.index
                    CenterForm(_appForm)
                End If
            End If

            ' Checked last, so when true it overrides any size chosen above with the exact-fit
            ' target.
            If nativeSizeRequestedAndFits() Then
                _appForm.Width = getResolutionTargetExactFit.r.w
                _appForm.Height = getResolutionTargetExactFit.r.h
                _currentRezIdx = getResolutionTargetExactFit.index
                CenterForm(_appForm)
            End If
        End If

        _initialFormActivateComplete = True

        If requestRezIdx <> -1 Then

            If getSetting("win_left", -1) <> -1 AndAlso getSetting("win_top", -1) <> -1 Then
                _repositionForm = New Point(CInt(getSetting("win_left", -1)), CInt(getSetting("win_top", -1)))
            End If

            _currentRezIdx = requestRezIdx
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when all of these hold: auto-scaling is on, largest-possible sizing is
    ''' off, the target resolution fits the working area of _screenLastClosedOn, and an exact fit
    ''' exists. For example, a 1280x720 target fits a 1366x728 working area, since 720 ≤ 728.
    ''' </summary>
    Private Function nativeSizeRequestedAndFits() As Boolean
        If _auto_scale_to_largest_possible_size Then
            'No perfect size was found (in the rubixSnapSizeWhenMaximized() function)
            'so we will instead pick from a list of common rez that fits
            Return False
        ElseIf _auto_scale_to_largest_possible_size = False AndAlso _autoScaleUI Then
            'A perfect size was not found, and auto_scale_to_largest_possible_size is not enabled
            'so we will just use the native size we were given in the app constructor
            If getWidthHtForCommonRez(_resolutionTarget).w <= _screenLastClosedOn.WorkingArea.Width Then
                If getWidthHtForCommonRez(_resolutionTarget).h <= _screenLastClosedOn.WorkingArea.Height Then
                    If getResolutionTargetExactFit.r IsNot Nothing Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
            Return False
        Else
            Return False
        End If

    End Function

    Private Sub initGFXInfo()

        ' Falls back to the primary screen when no last-used screen was set.
        _activeScreen = _screenLastClosedOn

        If _activeScreen Is Nothing Then
            'default to primary screen
            _activeScreen = System.Windows.Forms.Screen.PrimaryScreen
        End If

        Dim workingHt As Integer
        Dim workingWdth As Integer
        Dim disp_h As Integer
        Dim disp_w As Integer

        If _activeScreen.WorkingArea.Height < _activeScreen.Bounds.Height Then
            disp_h = _activeScreen.Bounds.Height
            workingHt = _activeScreen.WorkingArea.Height
        End If

        If _activeScreen.WorkingArea.Width < _activeScreen.Bounds.Width Then
            disp_w = _activeScreen.Bounds.Width
            workingWdth = _activeScreen.WorkingArea.Width
        End If

        _gfx.PrimaryDisplay.physical.bounds.h = _activeScreen.Bounds.Height
        _gfx.PrimaryDisplay.physical.bounds.w = _activeScreen.Bounds.Width
        ' Physical and logical records are filled from the same screen values. Aspect ratio is
        ' width over height, so 1920x1080 gives about 1.78.
        _gfx.PrimaryDisplay.physical.bounds.aspectRatio = _gfx.PrimaryDisplay.physical.bounds.w / _gfx.PrimaryDisplay.physical.bounds.h

        _gfx.PrimaryDisplay.physical.workingArea.w = _activeScreen.WorkingArea.Width
        _gfx.PrimaryDisplay.physical.workingArea.h = _activeScreen.WorkingArea.Height
        _gfx.PrimaryDisplay.physical.workingArea.aspectRatio = _gfx.PrimaryDisplay.physical.workingArea.w / _gfx.PrimaryDisplay.physical.workingArea.h

        _gfx.PrimaryDisplay.logical.bounds.w = _activeScreen.Bounds.Width
        _gfx.PrimaryDisplay.logical.bounds.h = _activeScreen.Bounds.Height
        _gfx.PrimaryDisplay.logical.bounds.aspectRatio = _gfx.PrimaryDisplay.logical.bounds.w / _gfx.PrimaryDisplay.logical.bounds.h

        _gfx.PrimaryDisplay.logical.workingArea.w = _activeScreen.WorkingArea.Width
        _gfx.PrimaryDisplay.logical.workingArea.h = _activeScreen.WorkingArea.Height
        _gfx.PrimaryDisplay.logical.workingArea.aspectRatio = _gfx.PrimaryDisplay.logical.workingArea.w / _gfx.PrimaryDisplay.logical.workingArea.h

        If Not _autoScaleUI Then
            'Force the min height/width
            Dim minWidth = _min_width_when_not_auto_scaled * _gfx.dpiScaleMultiplier
            Dim minHeight = _min_height_when_not_auto_scaled * _gfx.dpiScaleMultiplier
            runOnUIThreadSync(Function()
                                  _appForm.MinimumSize = New Size(minWidth, minHeight)
                                  Return Nothing
                              End Function)


        End If

    End Sub

    Public ReadOnly Property GFXInfo As GFXInfo
        Get
            Return _gfx
        End Get
    End Property

    ''' <summary>
    ''' Pins every page container class to the fixed target size and turns off scrolling on both
    ''' axes.
    ''' </summary>
    Private Sub handleBrowserCustomResize()

        css(".eui-page", "height", $"{_targetFixedResolutionHeight}px", True)
        css(".eui-page-cutscene", "height", $"{_targetFixedResolutionHeight}px", True)
        css(".eui-page-fullscreen", "height", $"{_targetFixedResolutionHeight}px", True)

        css(".eui-page", "width", $"{_targetFixedResolutionWidth}px", True)
        css(".eui-page-cutscene", "width", $"{_targetFixedResolutionWidth}px", True)
        css(".eui-page-fullscreen", "width", $"{_targetFixedResolutionWidth}px", True)

        css("body", "overflow-y", "hidden", True)
        css(".main-content", "overflow-y", "hidden", True)
        css(".eui-page", "overflow-y", "hidden", True)
        css(".eui-page-cutscene", "overflow-y", "hidden", True)
        css(".eui-page-fullscreen", "overflow-y", "hidden", True)

        css("body", "overflow-x", "hidden", True)
        css(".main-content", "overflow-x", "hidden", True)
        css(".eui-page", "overflow-x", "hidden", True)
        css(".eui-page-cutscene", "overflow-x", "hidden", True)
        css(".eui-page-fullscreen", "overflow-x", "hidden", True)

        ' The restore button is shown only when the screen is strictly larger than the target in
        ' both dimensions and the form is maximized. For example, a 1920x1080 screen with a
        ' 1920x1080 target keeps it hidden.
        If _gfx.PrimaryDisplay.physical.bounds.h > _targetFixedResolutionHeight AndAlso _gfx.PrimaryDisplay.physical.bounds.w > _targetFixedResolutionWidth Then
            'Screen big enough to go full-screen
            If _appForm.WindowState = FormWindowState.Maximized Then
                css(".eui-win-restore", "display", "", True)
            Else
                css(".eui-win-restore", "display", "none", True)
            End If

        Else
            css(".eui-win-restore", "display", "none", True)
        End If

    End Sub


    Friend Function getHeadlessDebugBrowser() As ChromiumWebBrowser
        Return _browserHeadlessDebug
    End Function

    Public Function MyApp()
        Return g_myApp
    End Function

    Public Function MyAppName() As String
        Return _appName
    End Function

    Public Sub disableUI()
        ' Does nothing until the first page has loaded.
        If loadedPageAtLeastOnce Then
            _api.disableUI()
        End If
    End Sub

    Public Sub enableUI()
        If loadedPageAtLeastOnce Then
            _api.enableUI()
        End If
    End Sub

    Public Sub disableModal()
        _api.disableModal()
    End Sub

    Public Sub enableModal()
        _api.enableModal()
    End Sub

    Public Sub disableNAV()
        ' Elements with the always-enabled class are exempt when navigation is disabled.
        _api.disableNAV(".always-enabled")
    End Sub

    Public Sub enableNAV()
        _api.enableNAV()
    End Sub

    Public Sub GoToPage(uri As String, pageState As Object, Optional ByVal preserveHistory As Boolean = True)
        NAVDisabled = False
        _uiDisabled = False
        _addToHistory = preserveHistory
        _preserveHistory = preserveHistory
        _addToHistory_State = pageState

        If Not uri.StartsWith("http://clr/html/") AndAlso Not uri.StartsWith("clr://") Then
            uri = $"http://clr/html/{uri}"
        End If

        executeJavaScript($"window.location.href = '{uri}'")
    End Sub

    Public Sub GoToPage(uri As String, Optional ByVal preserveHistory As Boolean = True)
        NAVDisabled = False
        _uiDisabled = False
        _addToHistory = preserveHistory
        _preserveHistory = preserveHistory

        If Not uri.StartsWith("http://clr/html/") AndAlso Not uri.StartsWith("clr://") Then
            If uri.StartsWith("html/") Then
                uri = $"http://clr/{uri}"
            Else
                uri = $"http://clr/html/{uri}"
            End If
        End If
        executeJavaScript($"window.location.href = '{uri}'")
    End Sub

    Friend Sub userCancel()

        Dim reenableUI As Integer = 0
        RaiseEvent UserCanceledProcess()

        If reenableUI Then
            enableUI()
        End If

    End Sub

    ''' <summary>
    ''' Processes pending window messages and then sleeps for the given number of milliseconds, both
    ''' on the UI thread.
    ''' </summary>
    Public Sub messagePumpAll(Optional ByVal sleep As Integer = 1)

        runOnUIThread(Sub()
                          System.Windows.Forms.Application.DoEvents()
                          Threading.Thread.Sleep(sleep)
                      End Sub)

    End Sub

    Public Sub SetFocus()
        _browser.Focus()
        messagePumpAll()
        ' Focus is requested again after pending messages are handled, in case handling them moved
        ' focus away from the browser.
        _browser.Focus()
    End Sub


    Public Sub MsgBox(ByVal msg As String, Optional caption As String = "",
                         Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                         Optional icon As MessageBoxIcon = MessageBoxIcon.Information)

        ' An empty caption falls back to the app name.
        If caption.Length = 0 Then
            caption = _appName
        End If

        ' MessageBox.Show is modal. The chosen button is discarded, and focus returns to the
        ' browser afterwards, once there is one.
        runOnUIThreadSync(Function()
                              System.Windows.Forms.MessageBox.Show(msg, caption, buttons, icon)
                              If _browser IsNot Nothing Then Me.SetFocus()
                              Return Nothing
                          End Function)

    End Sub

    ''' <summary>
    ''' Only yields the calling thread for 1 ms; it processes no window messages.
    ''' </summary>
    Public Sub messagePump()
        Try
            Threading.Thread.Sleep(1)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub messagePumpUIThread()
        Try
            ' DoEvents runs only when called on the form's own thread; from any other thread this
            ' does nothing, and errors are ignored.
            If g_WebUI._appForm IsNot Nothing AndAlso g_WebUI._appForm.InvokeRequired = False Then
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Function getScreenByDisplayName(displayName As String) As Screen

        ' An empty name, or a name that matches no screen's DeviceName exactly, gives
        ' My.Computer.Screen.
        If displayName = "" Then
            Return My.Computer.Screen
        Else

            For Each scr In Screen.AllScreens
                If scr.DeviceName = displayName Then
                    Return scr
                End If
            Next
            Return My.Computer.Screen
        End If

    End Function

    ''' <summary>
    ''' Picks the screen saved as active_display and compares its bounds with the saved last_rez_w
    ''' and last_rez_h. For example, saved 1920x1080 on a 1920x1080 screen counts as a match. Any
    ''' mismatch switches to the primary screen and clears the match flag.
    ''' </summary>
    Private Sub openSettingsDB()
        Dim displayName As String = getSetting("active_display", "")

        _screenLastClosedOn = getScreenByDisplayName(displayName)

        If _screenLastClosedOn Is Nothing Then
            _screenLastClosedOn = System.Windows.Forms.Screen.PrimaryScreen
        End If

        Dim w = getSetting("last_rez_w", 0)
        Dim h = getSetting("last_rez_h", 0)
        _currentRezIdx = -1

NewScreenResCheck:

        'Determine if the current desktop resolution matches the
        'desktop resolution the app last saw
        If w = _screenLastClosedOn.Bounds.Width Then
            If h = _screenLastClosedOn.Bounds.Height Then
                _lastLaunchRezIdx = Val(getSetting("_currentRezIdx", -1))
                _desktopResolutionMatchesLastRun = True
                GoTo getGFXInfo
            End If
        End If

        _screenLastClosedOn = Screen.PrimaryScreen

        _currentRezIdx = -1
        _desktopResolutionMatchesLastRun = False

getGFXInfo:

        If _desktopResolutionMatchesLastRun Then
            'If the last run autoscale preference
            'differs from the current autoscale preference
            'then return False
            If CBool(getSetting("autoScaleUI", True)) <> _autoScaleUI Then
                _desktopResolutionMatchesLastRun = False
            End If
        End If

        If _autoScaleUI = False Then
            If _desktopResolutionMatchesLastRun Then
                'Same resolution size, the DPI must match too
                _desktopResolutionMatchesLastRun = (getSetting("dpi", 96) = _gfx.dpi)
            End If
        End If


        ' When the run does not match, or the saved window is not visible, the saved size,
        ' position and resolution index are deleted. initialFormActivate then finds no saved index
        ' and takes its first-run sizing path.
        If _desktopResolutionMatchesLastRun = False OrElse savedSettingsInVisibleRegion() = False Then
            deleteSetting("autoScaleUI")
            deleteSetting("_currentRezIdx")
            deleteSetting("win_left")
            deleteSetting("win_top")
            deleteSetting("win_width")
            deleteSetting("win_height")
            deleteSetting("win_max")
        End If

    End Sub


End Class
