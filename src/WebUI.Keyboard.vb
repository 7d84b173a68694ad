Imports System.Data.SQLite
Imports System.Dynamic
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports JalsaRix.Au.DataAccess
Imports CefSharp
Imports CefSharp.Internals
Imports CefSharp.WinForms
Imports HtmlAgilityPack
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports MathNet.Numerics.LinearAlgebra

Partial Public Class WebUI
    Implements IRenderProcessMessageHandler
    Implements IKeyboardHandler
    Implements IContextMenuHandler
    Implements IRequestHandler
    Implements IDisplayHandler
    Implements IDisposable
    Implements IBrowserProcessHandler
    Implements ILoadHandler
    Implements ILifeSpanHandler
    Implements IDownloadHandler


#Region "Private Methods"

    ''' <summary>
    ''' Returns False only when a window position and size were saved and the saved top-left corner
    ''' lies on no screen. If either saved size is missing (-1), there is nothing to reject, so it
    ''' returns True. Only the corner is tested, not the whole rectangle. Example: with one
    ''' 1920x1080 screen at 0,0, a saved left of 5000 and top of 100 gives a point outside that
    ''' screen's bounds, so the result is False.
    ''' </summary>
    Private Function savedSettingsInVisibleRegion() As Boolean
        Dim saved_win_left = getSetting("win_left", -1)
        Dim saved_win_top = getSetting("win_top", -1)
        Dim saved_win_width = getSetting("win_width", -1)
        Dim saved_win_height = getSetting("win_height", -1)

        ' Width or height left at the -1 default means no window was saved yet, so the caller can
        ' use its own placement.
        If saved_win_width = -1 OrElse saved_win_height = -1 Then Return True

        Dim savedLoc As New Point(saved_win_left, saved_win_top)

        ' Screen.FromPoint never returns Nothing; for a point off every display it returns the
        ' closest screen, which is why the Contains check follows.
        Dim mainScreen As Screen = Screen.FromPoint(savedLoc)

        ' FromPoint gives the nearest screen, so the place must lie on it.
        If Not mainScreen.Bounds.Contains(savedLoc) Then Return False

        Return True
    End Function

#End Region

#Region "Settings DB"

    ''' <summary>
    ''' Does nothing when the data access object or its connection is missing. Otherwise it runs
    ''' VACUUM to compact the database file, closes the connection and drops _da. After this,
    ''' saveSetting returns silently because it checks _da first.
    ''' </summary>
    Private Sub closeSettingsDB()
        If _da Is Nothing Then Return
        If _da._friendConnection Is Nothing Then Return
        _da.executeSQL("vacuum;", Nothing)
        _da._friendConnection.Close()
        _da = Nothing
    End Sub

    ''' <summary>
    ''' Every read first creates the settings table if needed, so a brand-new database answers with
    ''' the default instead of failing. A missing row returns defaultValue unchanged. Example:
    ''' getSetting("win_width", -1) on a fresh database returns -1. The row's value is read
    ''' late-bound through entry.value.
    ''' </summary>
    Public Function getSetting(key As String, defaultValue As Object) As Object
        _da.executeSQL("create table if not exists settings (key text coallate nocase, value)", Nothing)
        Dim entry = _da.QuerySingleOrDefault(Of Object)("select value from settings where key = @key", New With {.key = key}, Nothing)
        If entry Is Nothing Then Return defaultValue
        ' SQLite keeps a Boolean as 1 or 0: it comes back as the default's type.
        If TypeOf defaultValue Is Boolean Then Return CBool(entry.value)
        ' Non-Boolean defaults get whatever SQLite stored, so numeric callers compare the result
        ' against their own default, such as -1 or 0.
        Return entry.value
    End Function

    ''' <summary>
    ''' Upserts one key. It looks the key up first, then picks UPDATE when a row exists and INSERT
    ''' otherwise, so this path never adds a second row for a key. It silently does nothing once the
    ''' database is closed. It expects the settings table to exist already; getSetting is what
    ''' creates it.
    ''' </summary>
    Public Sub saveSetting(key As String, value As Object)
        If _da Is Nothing Then Return

        ' The existing value itself is not used; the lookup only decides between the two
        ' statements.
        Dim entry = _da.QuerySingleOrDefault(Of Object)("select value from settings where key = @key", New With {.key = key}, Nothing)
        Dim bEntryExists = entry IsNot Nothing

        ' The parameter names carry the @ prefix so they bind to the @key and @value placeholders
        ' that both statements share.
        Dim lstParameters As New List(Of insertParameterSQLite)
        lstParameters.Add(New insertParameterSQLite With {.name = "@key", .value = key})
        lstParameters.Add(New insertParameterSQLite With {.name = "@value", .value = value})
        Dim stmt = ""
        If bEntryExists Then
            stmt = "update settings set value = @value where key = @key"
        Else
            stmt = "insert into settings(key, value) values (@key, @value)"
        End If
        ' preparedInsert runs both the UPDATE and the INSERT form with the same two parameters.
        _da.preparedInsert(stmt, lstParameters, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes the row for the key. A key with no row deletes nothing and raises no error.
    ''' </summary>
    Public Sub deleteSetting(key As String)
        Dim lstParameters As New List(Of insertParameterSQLite)
        lstParameters.Add(New insertParameterSQLite With {.name = "@key", .value = key})

        ' The ExpandoObject's key member supplies the value bound to @key in the DELETE statement.
        Dim eo As Object = New ExpandoObject
        eo.key = key

        _da.Execute("delete from settings where key = @key", eo, Nothing)
    End Sub

#End Region

#Region "Loading Screen"

    ''' <summary>
    ''' Builds a script that sets the HTML of the element with class eui-loading-msg. It runs the
    ''' script through executeJavaScriptWaitBrowser rather than the plain executeJavaScript used
    ''' elsewhere.
    ''' </summary>
    Public Sub updateLoadingMessage(msg As String)
        executeJavaScriptWaitBrowser(setHTMLBatchInternal(".eui-loading-msg", msg))
    End Sub

#End Region

#Region "History"
    ''' <summary>
    ''' Exposes the navigation stack itself, so callers that push to it or pop from it change the
    ''' back-navigation state directly.
    ''' </summary>
    Public ReadOnly Property History As Stack(Of HistoryElement)
        Get
            Return _history
        End Get
    End Property

    ''' <summary>
    ''' Resets every navigation flag so the next page load counts as a fresh forward navigation: it
    ''' is added to history, is neither back nor F5, and keeps no scroll offset. Both back-button
    ''' selectors get the disabled class, but only the first one has its enabled flag tracked in
    ''' _btnBackEnabled.
    ''' </summary>
    Public Sub clearHistory()
        _history.Clear()
        _arrivedViaBackButton = False
        _arrivedViaF5Refresh = False
        _addToHistory = True
        _setScrollPosOnLoadEnd = 0

        addClass(_btnBackSelector, "disabled")
        _btnBackEnabled = False

        addClass(_btnBackSelectorUser, "disabled")
    End Sub
#End Region

#Region "Navigation Properties"
    Public ReadOnly Property PageLoadComplete As Boolean
        Get
            Return _pageLoadComplete
        End Get
    End Property
    Public ReadOnly Property AppDir As String
        Get
            Return _appDir
        End Get
    End Property

    Public ReadOnly Property ReadResourcesFromDisk() As Boolean
        Get
            Return _readFromDisk
        End Get
    End Property

    Friend ReadOnly Property Browser As ChromiumWebBrowser
        Get
            Return _browser
        End Get
    End Property

    ''' <summary>
    ''' Setting a handler first unregisters "_page" and every key in _dicExposed from the JavaScript
    ''' object repository, so the previous page's bound objects are gone before the new handler
    ''' takes over.
    ''' </summary>
    Public Property ActiveHandler As IPageHandler
        Get
            Return _activeHandler
        End Get
        Set(value As IPageHandler)
            _activeHandler = value
            ' Holds Nothing when the new handler does not derive from BasePageHandler.
            _activeHandlerBasePageHandler = TryCast(_activeHandler, BasePageHandler)

            _browser.JavascriptObjectRepository.UnRegister("_page")
            For Each kvp In _dicExposed
                _browser.JavascriptObjectRepository.UnRegister(kvp.Key)
            Next

            ' Only a BasePageHandler gets a fresh GUID instance ID, which is mirrored in
            ' _instanceID. Any other handler leaves _instanceID at its previous value.
            If TypeOf _activeHandler Is BasePageHandler Then
                DirectCast(_activeHandler, BasePageHandler).instanceID = Guid.NewGuid.ToString
                _instanceID = DirectCast(_activeHandler, BasePageHandler).instanceID
            End If
            ' The proxy is given the same handler so both objects refer to one active page.
            Me.Proxy.ActiveHandler = _activeHandler
        End Set
    End Property

    ''' <summary>
    ''' Records the navigation options in fields before changing the location, so they are already
    ''' in place when the load that follows is handled. The pending message pump runs first, then
    ''' the page is sent to the URL. Example: F5 calls Nav(_url, False, 0, False, True), which
    ''' reloads the current page flagged as an F5 refresh.
    ''' </summary>
    Public Sub Nav(url As String, Optional viaBackButton As Boolean = False, Optional setScrollPosOnLoadEnd As Integer = 0, Optional forceReloadOnNav As Boolean = False, Optional viaF5Refresh As Boolean = False)
        _arrivedViaF5Refresh = viaF5Refresh
        _forceReloadOnNav = forceReloadOnNav
        _url = url
        _setScrollPosOnLoadEnd = setScrollPosOnLoadEnd
        _arrivedViaBackButton = viaBackButton
        messagePump()
        ' The URL is placed inside a single-quoted JavaScript string literal.
        Me.executeJavaScript($"window.location.href = '{url}'")
        Return
    End Sub

#End Region

#Region "Command Line Args"

    ''' <summary>
    ''' Works out the GPU setting and the device scale factor, then writes the Chromium switches
    ''' into the CEF settings. The choice of scale factor has to happen before Chromium starts,
    ''' because it is passed as force-device-scale-factor.
    ''' </summary>
    Private Sub addCommandLineArgs(usersettings As CefSettings)
        Dim cmdLineArgs As String() = Environment.GetCommandLineArgs

        ' Index 0 is the executable path, so the scan starts at 1. A "/nogpu" in any letter case
        ' turns GPU acceleration off.
        If cmdLineArgs.Count > 1 Then
            For i = 1 To cmdLineArgs.Count - 1
                If cmdLineArgs(i).ToLower = "/nogpu".ToLower Then
                    _GPUAcceleration = False
                    Continue For
                End If
            Next
        End If

        Dim previousResolutionWidth = getSetting("last_rez_w", 0)
        Dim previousResolutionHeight = getSetting("last_rez_h", 0)
        Dim bHasLastRunResolution As Boolean = False
        bHasLastRunResolution = False
        If bHasLastRunResolution = False Then
            ' When the desktop matches the last run and a resolution index is known, that entry's
            ' zoom becomes the scale factor, or 1 when auto-scaling is off.
            If _desktopResolutionMatchesLastRun Then
                If _currentRezIdx <> -1 Then
                    If _autoScaleUI Then
                        _commandLineScaleFactor = _compatibleResolutions(_currentRezIdx).zoom
                    Else
                        _commandLineScaleFactor = 1
                    End If
                    _browserScaleFactor = _commandLineScaleFactor
                    bHasLastRunResolution = True
                End If
            End If
        End If

        ' Otherwise it prefers a perfect fit for a maximized window and falls back to the best
        ' windowed fit. Item2 is the resolution index; -1 means none was found, and the scale
        ' factor is then left as it was.
        If bHasLastRunResolution = False Then
            Dim perfect = getPerfectFitMaximized()
            If perfect.Item1 Is Nothing Then
                _currentRezIdx = getBestFitWindowed().Item2
            Else
                _currentRezIdx = perfect.Item2
            End If

            If _currentRezIdx <> -1 Then
                If _autoScaleUI Then
                    _commandLineScaleFactor = _compatibleResolutions(_currentRezIdx).zoom
                Else
                    _commandLineScaleFactor = 1
                End If
                _browserScaleFactor = _commandLineScaleFactor
            End If
        End If

        With usersettings.CefCommandLineArgs
            usersettings.PersistSessionCookies = True
            ' We want sessions second logins to persist
            usersettings.PersistUserPreferences = True

            If Not _GPUAcceleration Then usersettings.DisableGpuAcceleration()
            ' Chromium needs a dot as the decimal mark. The number is formatted to three places in
            ' the current culture, and that culture's separator is then replaced. Example: 1.25
            ' under a comma culture becomes "1,250", then "1.250".
            If _commandLineScaleFactor <> -1 Then .Add("force-device-scale-factor", FormatNumber(_commandLineScaleFactor, 3).Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, "."))
            .Add("allow-http-screen-capture", 1) 'Used to allow Chrome to use desktopCapture.chooseDesktopMedia API
            .Add("enable-devtools-experiments", 1)
            .Add("enable-experimental-web-platform-features", 1)
            ' The pages' own calls to ajax:// and http://page/ cross origins, and their handlers
            ' send no CORS headers.
            .Add("disable-web-security", 1)
            .Add("unlimited-storage", 1)
            .Add("disable-user-media-security", 1)
            .Add("javascript-harmony", 1)

        End With

        ' UIScale follows the chosen factor, and -1 (none chosen) maps to 1.
        If _commandLineScaleFactor <> -1 Then UIScale = _commandLineScaleFactor Else UIScale = 1

    End Sub

#End Region

#Region "Scheme Handler"

    ''' <summary>
    ''' Routes every custom scheme, plus the listed http and https host names, to the single scheme
    ''' handler factory _factory. Entries with a DomainName only catch that host under the scheme,
    ''' so other http hosts still go to the network. The fs entries and the http fs and tmp hosts
    ''' are registered as non-standard schemes, and the http clr host is marked secure.
    ''' </summary>
    Private Sub registerCustomSchemes(usersettings As CefSettings)
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "exe", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "dll", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "https", .DomainName = "clr", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "https", .DomainName = "dll", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "aus", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "dll", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "clr", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "eui", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "modal", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "app", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "disk", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "fs", .SchemeHandlerFactory = _factory, .IsStandard = False}) 'Need for filesystem://
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "applicationdata", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "ajax", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "ajax", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "xhr", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "clr", .SchemeHandlerFactory = _factory, .IsSecure = True}) 'Used for the clr localhost fix
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "app", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "eui", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "page", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "dyn", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "tmp", .SchemeHandlerFactory = _factory})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "fs", .SchemeHandlerFactory = _factory, .IsStandard = False})
        usersettings.RegisterScheme(New CefCustomScheme With {.SchemeName = "http", .DomainName = "tmp", .SchemeHandlerFactory = _factory, .IsStandard = False})
    End Sub

#End Region

#Region "UI Scaling"
    ''' <summary>
    ''' Window-enumeration callback. It reads up to 256 characters of each window's class name and
    ''' remembers any handle whose class contains "chrome_widget". It returns True so enumeration
    ''' continues, which means the last matching window found is the one kept in _browserHwnd.
    ''' </summary>
    Private Function EnumWindow(Handle As IntPtr, Parameter As IntPtr) As Boolean
        Dim cname As New System.Text.StringBuilder("", 256)
        Dim rstr As Integer
        Dim className As String = ""
        rstr = GetClassName(Handle, cname, 256)
        className = cname.ToString
        If className.ToLower.Contains("chrome_widget") Then
            _browserHwnd = Handle
        End If
        Return True
    End Function
#End Region

#Region "Keyboard Handling"

    ''' <summary>
    ''' Returning False claims no key before Chromium sees it, so every key event reaches
    ''' OnKeyEvent.
    ''' </summary>
    Public Function OnPreKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean, ByRef isKeyboardShortcut As Boolean) As Boolean Implements IKeyboardHandler.OnPreKeyEvent
        Return False
    End Function

#End Region

#Region "Resolutions"
    ''' <summary>
    ''' Signature of the RezChanged event. It carries the same width, height, zoom and delta values
    ''' that are sent to the page as eui_rez_changed.
    ''' </summary>
    Public Delegate Sub RezChangedEventHandler(w As Integer, h As Integer, zoom As Double, delta As Double)

    ''' <summary>
    ''' Chromium already renders at _browserScaleFactor, the factor fixed on the command line at
    ''' startup. Changing the resolution therefore applies CSS zoom equal to the ratio of the target
    ''' zoom to that factor. Example: started at 1.25 with a target zoom of 1.5 gives a delta of
    ''' 1.2, and 1.25 × 1.2 gives 1.5 on screen. Nothing happens until the page has finished
    ''' loading, and with auto-scaling off the factor is reset to 1.
    ''' </summary>
    Private Sub updateFontSize()
        If _autoScaleUI = False Then
            _browserScaleFactor = 1
            Return
        End If

        If _pageLoadComplete = False Then Return

        Dim delta As Decimal = 1
        If _compatibleResolutions(_currentRezIdx).zoom <> _browserScaleFactor Then
            delta = _compatibleResolutions(_currentRezIdx).zoom / _browserScaleFactor
        End If
        ' Keeps a zero ratio from collapsing the page to zero zoom.
        If delta = 0 Then delta = 1

        Dim myData As New Dictionary(Of String, Double)
        myData.Add("w", _compatibleResolutions(_currentRezIdx).w)
        myData.Add("h", _compatibleResolutions(_currentRezIdx).h)
        myData.Add("zoom", _compatibleResolutions(_currentRezIdx).zoom)
        myData.Add("delta", delta)
        ' The page's JavaScript event and the .NET RezChanged event receive the same four values.
        fireJSEvent("eui_rez_changed", myData)
        RaiseEvent RezChanged(_compatibleResolutions(_currentRezIdx).w, _compatibleResolutions(_currentRezIdx).h, _compatibleResolutions(_currentRezIdx).zoom, delta)

        ' The invariant culture keeps the decimal mark a dot, so the CSS and script values parse
        ' in any locale.
        css("body", "zoom", delta.ToString(CultureInfo.InvariantCulture), True)

        'Below is for the wait page
        If _showWaitPage Then
            _browserWait.ExecuteScriptAsync($"$('body').css('zoom', {delta.ToString(CultureInfo.InvariantCulture)})")
        End If

        'Below is for the Splash Screen
        If debuggerAttached() = False Then
            If _browserSplash IsNot Nothing Then
                If Not _browserSplashShown Then
                    _browserSplash.ExecuteScriptAsync($"$('body').css('zoom', {delta.ToString(CultureInfo.InvariantCulture)})")
                End If
            End If
        End If

        ' The typeof guard skips pages that have not defined the _e helper object.
        executeJavaScript($"if (typeof _e !== 'undefined') {{_e.UIScale = {_commandLineScaleFactor.ToString(CultureInfo.InvariantCulture)}; _e.zoomDelta = {delta.ToString(CultureInfo.InvariantCulture)}; }}")
        ' Controls are positioned again after the zoom change, because their on-screen size has
        ' changed.
        positionControls()
    End Sub

    ''' <summary>
    ''' On the UI thread, and only while the form is maximized, it stretches the splash browser over
    ''' the main browser and brings it to the front. It then applies the same zoom ratio as
    ''' updateFontSize, but only when auto-scaling is on.
    ''' </summary>
    Private Sub updateFontSizeSplash()
        runOnUIThreadSync(Function()
                              If _appForm.WindowState = FormWindowState.Maximized Then
                                  If _browserSplash IsNot Nothing Then

                                      _browserSplash.Left = 0
                                      _browserSplash.Top = 0
                                      _browserSplash.Width = _browser.Width
                                      _browserSplash.Height = _browser.Height
                                      _browserSplash.BringToFront()
                                  End If
                              End If
                              Return Nothing
                          End Function)

        Dim delta = 1.0
        If _autoScaleUI Then
            If _compatibleResolutions(_currentRezIdx).zoom <> _browserScaleFactor Then
                delta = _compatibleResolutions(_currentRezIdx).zoom / _browserScaleFactor
            End If
        Else
            delta = 1.0
        End If

        If delta = 0 Then delta = 1
        'Below is for the Splash Screen
        If _browserSplash IsNot Nothing Then
            If _autoScaleUI Then
                _browserSplash.ExecuteScriptAsync($"$('body').css('zoom', {delta.ToString(CultureInfo.InvariantCulture)})")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only while a debugger is attached. Single quotes are turned into double quotes so the
    ''' message cannot end the single-quoted JavaScript literal. Any script failure is ignored.
    ''' </summary>
    Private Sub euiConsoleDebugMsg(msg As String)
        If debuggerAttached() Then
            msg = msg.Replace("'", """")
            Try
                executeJavaScript($"if (typeof _e !== 'undefined') {{_e.debugMsg('{msg}') }}")
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returning False lets Chromium handle the key as usual. bResults never becomes True, so the
    ''' only True results are consuming the splash-dismiss key and closing the find form with
    ''' Escape.
    ''' </summary>
    Public Function OnKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean) As Boolean Implements IKeyboardHandler.OnKeyEvent
        'As this is pressed before form is displayed we cannot determine screen when using primaryScreen
        Dim primScreen = Screen.PrimaryScreen

        ' While the UI is disabled, every key except Escape is passed straight through.
        If _uiDisabled AndAlso windowsKeyCode <> Keys.Escape Then Return False

        Dim bResults = False

        ' Only KeyDown and KeyUp events get here; RawKeyDown and Char events are ignored.
        If type <> KeyType.KeyUp AndAlso type <> KeyType.KeyDown Then Return False

        ' Unless the startup logo is suppressed, the first key press dismisses the splash and is
        ' consumed. The browser is shown only when a BasePageHandler is active.
        If Not _browserSplashShown Then
            If _supressAUStartUpLogo Then

            Else
                _browserSplashShown = True

                ' We want to show the page even if an exception has happened and there is no Page Handler
                If _activeHandler IsNot Nothing AndAlso (TypeOf _activeHandler Is BasePageHandler) Then
                    showBrowser()
                End If
                Return True
            End If
        End If

        ' Only the Ctrl flag counts as the modifier here; Alt is not tested.
        Dim bHasModifierKey As Boolean = (modifiers And CefEventFlags.ControlDown) > 0
        Dim bHasShiftKey As Boolean = (modifiers And CefEventFlags.ShiftDown) > 0

        Dim hotKeyHandled = False

        Select Case windowsKeyCode
            ' The active page gets the hotkey first, if it implements IHotKeyHandler. The
            ' application-wide handler runs only when the page did not handle it.
            Case Keys.Enter
                If _uiDisabled Then Return bResults
                If _activeHandler IsNot Nothing Then
                    If TypeOf _activeHandler Is IHotKeyHandler Then
                        hotKeyHandled = DirectCast(_activeHandler, IHotKeyHandler).HandleHotKey(Me, windowsKeyCode)
                    End If
                End If

                If hotKeyHandled = False Then
                    g_myApp?.HandleHotKey(Me, windowsKeyCode)
                End If
            ' The strip, the dimmer and the context menu are dismissed on both the down and the up
            ' event. An open find form is closed and the key is consumed.
            Case Keys.Escape
                HideSystemWarningStrip()
                hideGlobalDimmer()
                DismissContextMenu()

                If _findForm IsNot Nothing Then
                    runOnUIThread(Sub()
                                      _findForm.Close()
                                      _findForm = Nothing
                                  End Sub)
                    Return True
                End If

                ' The rest runs only on KeyUp, in this order: complete the cutscene when no modal
                ' is open, close a modal that allows Escape, run the hotkey chain, then raise
                ' eui_os_key_escape in the page.
                If type = KeyType.KeyUp Then
                    If _activePageModal Is Nothing AndAlso _cutsceneMode AndAlso _cutsceneCompleteURL.Length > 0 Then
                        executeJavaScript("_e.cutsceneComplete()")
                    End If

                    If _activePageModal IsNot Nothing Then
                        If _activePageModal.AllowUserCancelWithESC Then
                            closePageModal(_activePageModal.FullName)
                        End If
                    End If

                    If _activeHandler IsNot Nothing Then
                        If TypeOf _activeHandler Is IHotKeyHandler Then
                            hotKeyHandled = DirectCast(_activeHandler, IHotKeyHandler).HandleHotKey(Me, windowsKeyCode)
                        End If
                    End If

                    If hotKeyHandled = False Then
                        g_myApp?.HandleHotKey(Me, Keys.Escape)
                    End If

                    fireJSEvent("eui_os_key_escape", Nothing)
                End If

            ' Ctrl plus the plus/equals key steps up one resolution on KeyUp, and only when
            ' auto-scaling is on.
            Case Keys.Oemplus
                If _autoScaleUI Then
                    If type = KeyType.KeyUp Then
                        If bHasModifierKey Then
                            increaseRez(1)
                        End If
                    End If
                End If
            Case Keys.OemMinus
                If _autoScaleUI Then
                    If type = KeyType.KeyUp Then
                        If bHasModifierKey Then
                            decreaseRez(1)
                        End If
                    End If
                End If
            ' Ctrl+0 jumps to the resolution that fits the screen exactly, when there is one.
            Case Keys.D0
                Dim resolution As AuResolution = getResolutionTargetExactFit().r
                If bHasModifierKey = True AndAlso resolution IsNot Nothing Then
                    _currentRezIdx = resolution.index
                    updateUIWithCurrentResolution(True, True)
                End If
            Case Keys.Back
                'Back Spacing should also behave like you hit the back button
                If AllowBackNav() Then
                    If _webViewIsVisible = False Then
                        If _userDisableBackspace = False Then
                            If type = KeyType.KeyUp Then
                                ' The KeyUp test is repeated inside the condition, which also
                                ' needs no visible page modal, backspace allowed, navigation
                                ' enabled, no modal mode, a non-empty history and no input field
                                ' focused.
                                If _pageModalIsVisible = False AndAlso
                                   _allowBackSpaceKey AndAlso
                                   Not NAVDisabled AndAlso
                                   Not _modalMode AndAlso
                                   type = KeyType.KeyUp AndAlso
                                   _history.Count > 0 AndAlso
                                   inputFieldHasFocus = False Then
                                    _api.goBack(_lastPageWasExternal)
                                End If
                            End If
                        End If
                    Else
                        ' While the embedded web view is showing, Backspace moves back in that
                        ' view's own Chromium history instead of the application's history.
                        If BrowserWebView IsNot Nothing Then
                            If BrowserWebView.IsBrowserInitialized Then
                                If BrowserWebView.GetBrowser.CanGoBack Then
                                    BrowserWebView.GetBrowser.GoBack()
                                End If
                            End If
                        End If
                    End If
                End If
            Case Keys.F5
                If type = KeyType.KeyUp Then
                    If _pageModalIsVisible = False Then
                        ' AndAlso and And bind tighter than OrElse, so this reads as (F5 allowed
                        ' and navigation enabled) or (debugger attached and navigation enabled).
                        ' Example: with F5 disallowed but a debugger attached, F5 still reloads,
                        ' unless navigation is disabled.
                        If _allowF5Refresh AndAlso Not NAVDisabled OrElse debuggerAttached() And Not NAVDisabled Then
                            Nav(_url, False, 0, False, True)
                        End If
                    End If
                End If
            Case Keys.F
                ' Ctrl+F creates and shows a new find form on the UI thread. Because it has its
                ' own case, this combination never goes to the hotkey handlers.
                If bHasModifierKey Then
                    runOnUIThread(Sub()
                                      _findForm = New frmFind(Me)
                                      _findForm.Show()
                                  End Sub)
                End If
            ' Toggles between windowed mode, centred on screen, and the maximized resolution, on
            ' the UI thread.
            Case Keys.F11
                runOnUIThread(Sub()
                                  If _appForm.WindowState = FormWindowState.Maximized Then
                                      decreaseToWindowed()
                                      CenterForm(_appForm)
                                  Else
                                      increaseRezToMaximize()
                                  End If
                              End Sub)
            Case Keys.F9
                If type = KeyType.KeyUp Then

                End If
            ' Ctrl opens dev tools for the scrape browser, but only when its Top is not negative.
            ' Shift opens them for the main browser. A plain F12 calls ShowDevTools only when dev
            ' tools are allowed and no debugger process is running.
            Case Keys.F12
                'F12 Dev Tools (no docking)
                If type = KeyType.KeyUp Then
                    If bHasModifierKey Then
                        If BrowserScrape IsNot Nothing AndAlso BrowserScrape.Top >= 0 Then
                            BrowserScrape.ShowDevTools(Nothing, 0, 0)
                        End If
                    ElseIf bHasShiftKey Then
                        If _browser IsNot Nothing Then
                            _browser.ShowDevTools(Nothing, 0, 0)
                        End If
                    ElseIf _allowDevTools AndAlso type = KeyType.KeyUp Then
                        If _debuggerProcess Is Nothing OrElse _debuggerProcess.HasExited Then
                            ShowDevTools()
                        End If
                    End If
                End If
            Case Else
                ' Only Ctrl combinations and function keys reach the hotkey chain here. F5, F9,
                ' F11 and F12 are matched by earlier cases, so they never arrive here.
                If bHasModifierKey OrElse (windowsKeyCode >= Keys.F1 AndAlso windowsKeyCode <= Keys.F12) Then
                    If _uiDisabled Then Return bResults
                    If _activeHandler IsNot Nothing Then
                        If TypeOf _activeHandler Is IHotKeyHandler Then
                            hotKeyHandled = DirectCast(_activeHandler, IHotKeyHandler).HandleHotKey(Me, windowsKeyCode)
                        End If
                    End If

                    If hotKeyHandled = False Then
                        g_myApp?.HandleHotKey(Me, windowsKeyCode)
                    End If
                End If

        End Select
        Return bResults
    End Function

    ''' <summary>
    ''' A BasePageHandler decides for itself. Any other handler, or no handler at all, allows back
    ''' navigation.
    ''' </summary>
    Friend Function AllowBackNav() As Boolean
        If TypeOf _activeHandler Is BasePageHandler Then Return DirectCast(_activeHandler, BasePageHandler).AllowBackNav() Else Return True
    End Function

#End Region

    ''' <summary>
    ''' The colour is passed to _e.showGlobalDimmer as a quoted string and the opacity as a bare
    ''' number.
    ''' </summary>
    Public Sub showGlobalDimmer(Optional color As String = "black", Optional opacity As Double = 0.45)
        executeJavaScript($"_e.showGlobalDimmer('{color}', {opacity});")
    End Sub

    Public Sub hideGlobalDimmer()
        executeJavaScript($"_e.hideGlobalDimmer();")
    End Sub

    ''' <summary>
    ''' Closes the form's context menu on the UI thread, if that menu exists.
    ''' </summary>
    Private Sub DismissContextMenu()
        If _appForm.ContextMenuStrip1 IsNot Nothing Then
            runOnUIThread(Sub()
                              _appForm.ContextMenuStrip1.Close()
                          End Sub)
        End If
    End Sub

#Region "EUI Page Modals"

    ''' <summary>
    ''' Acts only on modal names registered in _dicPageModals. It hides the eui-modal element whose
    ''' IPageModal attribute is the lower-cased name. When called from .NET (fromVB) it also raises
    ''' the page's &lt;name&gt;_onclose event. It then clears the active modal, gives the modal's
    ''' OnClose the current handler, and marks no modal as visible. Example: Escape passes
    ''' _activePageModal.FullName here.
    ''' </summary>
    Public Sub closePageModal(modal As String, Optional fromVB As Boolean = True)
        If _dicPageModals.ContainsKey(modal) Then
            ' Close Dimmers
            hideGlobalDimmer()

            executeJavaScript($"$(""eui-modal[IPageModal='{modal.ToLower}']"").hide();")

            If fromVB Then
                executeJavaScript($"_e.fireJSEvent('{modal.ToLower}_onclose', null)")
            End If
            _activePageModal = Nothing
            If _dicPageModals(modal).IPageModal IsNot Nothing Then
                _dicPageModals(modal).IPageModal.OnClose(Me, _activeHandler)
            End If
            _pageModalIsVisible = False
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs synchronously on the UI thread. The position is stored only while the window is not
    ''' maximized, so the last windowed position is kept for later use.
    ''' </summary>
    Private Sub saveLastFormPosition()
        runOnUIThreadSync(Function()
                              If _appForm.WindowState <> FormWindowState.Maximized Then
                                  _lastformX = _appForm.Left
                                  _lastformY = _appForm.Top
                              End If
                              Return Nothing
                          End Function)
    End Sub


End Class
