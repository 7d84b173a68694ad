Imports CefSharp
Imports CefSharp.WinForms
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports System.IO
Imports System.Text
Imports System.Web

Partial Public Class WebUI
  Implements System.IDisposable
  Implements IRenderProcessMessageHandler
  Implements IContextMenuHandler
  Implements IRequestHandler
  Implements IKeyboardHandler
  Implements IDisplayHandler
  Implements IBrowserProcessHandler
  Implements ILoadHandler
  Implements ILifeSpanHandler
  Implements IDownloadHandler

#Region "  misc helper functions "

  Private Function isPathInsideFolder(folder As String, target As String) As Boolean
    Try
      ' The trailing separator stops a sibling such as "temp2" from passing as inside "temp". An
      ' empty folder means the current directory. The comparison ignores case, matching Windows
      ' paths.
      Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
      Dim full As String = Path.GetFullPath(target)
      Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    Catch ex As Exception
      ' Malformed paths make GetFullPath throw, and any such path counts as outside.
      Return False
    End Try
  End Function

  Private Sub cleanupTempDir()
    Try
      ' Recursive delete followed by recreate leaves an empty folder. A locked file makes the
      ' delete throw, leaving the folder and its contents as they were.
      System.IO.Directory.Delete(AppData_temp_dir, True)
      My.Computer.FileSystem.CreateDirectory(AppData_temp_dir)
    Catch ex As Exception
    End Try

  End Sub

  Private Sub saveFormPosition()

    runOnUIThreadSync(
  Function()
    Dim s = Screen.FromPoint(New Point(_appForm.Left, _appForm.Top))
    If _screenLastClosedOn IsNot Nothing AndAlso s IsNot Nothing Then
      ' A resolution that differs from the screen last closed on makes the next launch center the
      ' form.
      If _screenLastClosedOn.Bounds.Width <> s.Bounds.Width OrElse _screenLastClosedOn.Bounds.Height <> s.Bounds.Height Then
        saveSetting("force_center_on_screen", 1)
      Else
        saveSetting("force_center_on_screen", 0)
      End If
    Else
      saveSetting("force_center_on_screen", 0)
    End If
    saveSetting("active_display", s.DeviceName)
    saveSetting("last_rez_w", s.Bounds.Width)
    saveSetting("last_rez_h", s.Bounds.Height)

    saveSetting("window_state", _appForm.WindowState)
    saveSetting("_currentRezIdx", _currentRezIdx)
    saveSetting("win_max", IIf(_appForm.WindowState = FormWindowState.Maximized, True, False))
    saveSetting("win_left", _appForm.Left)
    saveSetting("win_top", _appForm.Top)
    saveSetting("autoScaleUI", _autoScaleUI)
    saveSetting("dpi", _gfx.dpi)
    ' Under auto scaling the size is removed, so the next launch takes it from the chosen
    ' resolution rather than a stale saved size.
    If Not _autoScaleUI Then
      saveSetting("win_width", _appForm.Width)
      saveSetting("win_height", _appForm.Height)
    Else
      deleteSetting("win_height")
      deleteSetting("win_width")
    End If

    Return Nothing
  End Function)
  End Sub

  Private Sub _hostForm_Closed(sender As Object, e As EventArgs) Handles _appForm.Closed
    Try
      If _metabase IsNot Nothing Then
        _metabase.Dispose()
      End If
      If Audio IsNot Nothing Then
        Audio.closeDown()
      End If
      Resources.closeDown()
      closeSettingsDB()
      If InMemoryTempDB IsNot Nothing Then
        InMemoryTempDB.Dispose()
      End If
      If BrowserScrape IsNot Nothing Then
        BrowserScrape.Dispose()
        BrowserScrape = Nothing

      End If

      If _browserSplash IsNot Nothing Then
        _browserSplash.Dispose()
        _browserSplash = Nothing
      End If

      If BrowserScrape IsNot Nothing Then
        BrowserScrape.Dispose()
        BrowserScrape = Nothing
      End If

      If _browserWait IsNot Nothing Then
        _browserWait.Dispose()
        _browserWait = Nothing
      End If
      cleanupTempDir()
      If _debuggerProcess IsNot Nothing Then
        If Not _debuggerProcess.HasExited Then
          Try
            ' Only asks the process to close; it is not killed.
            _debuggerProcess.CloseMainWindow()
          Catch ex As Exception

          End Try
        End If
      End If

      ' Once this is True, runOnUIThread silently drops work and runOnUIThreadSync returns Nothing
      ' without running its code, so nothing queued after this point reaches the closed form.
      _hostForm_CloseCompleted = True

      ' Removing the sentinel is the last step inside the Try, so if any earlier cleanup throws,
      ' the sentinel file stays and the next launch sees abnormalShutDown() as True.
      removeBadShutdownSentinel()

    Catch ex As Exception
    End Try

  End Sub

  Private Sub createLaunchFile()
    Dim filename As String = System.IO.Path.Combine(AppData_root_dir, LAUNCH_SENTINEL_FILE)
    Try
      If Not My.Computer.FileSystem.FileExists(filename) Then
        ' An existing sentinel from a run that did not close cleanly is kept, not overwritten.
        ' On the first run the AppData root does not exist yet.
        My.Computer.FileSystem.CreateDirectory(AppData_root_dir)
        My.Computer.FileSystem.WriteAllText(filename, Now, False)
      End If
    Catch ex As Exception
    End Try
  End Sub

  Private Sub removeBadShutdownSentinel()
    Try
      Dim filename As String = System.IO.Path.Combine(AppData_root_dir, LAUNCH_SENTINEL_FILE)
      If My.Computer.FileSystem.FileExists(filename) Then
        My.Computer.FileSystem.DeleteFile(filename)
      End If

    Catch ex As Exception
    End Try
  End Sub

  Private Function abnormalShutDown() As Boolean

    ' A run under a debugger is never reported as abnormal, whatever the sentinel says.
    If Utils.debuggerAttached() Then
      Return False
    End If

    Dim filename As String = System.IO.Path.Combine(AppData_root_dir, LAUNCH_SENTINEL_FILE)
    If My.Computer.FileSystem.FileExists(filename) Then
      Return True
    Else
      Return False
    End If

  End Function

  Sub setLeftWindowRegion(html As String)
    ' html goes into a single-quoted script string as is, so it must not contain a single quote or
    ' a line break.
    executeJavaScript(String.Format("_e.setLeftWindowRegion('{0}')", html))
  End Sub

  Sub setCenterWindowRegion(html As String)
    executeJavaScript(String.Format("$('.eui-center-window-region').empty().append('{0}');", html))
  End Sub

  Sub setRightWindowRegion(html As String)
    executeJavaScript(String.Format("_e.setRightWindowRegion('{0}')", html))
  End Sub

#End Region

#Region " Page State Support "

  ''' <summary>
  ''' provides the page handler a chance to reset the pageState object, instance variables, and any other state information that requires
  ''' reset between "requests" within a page.
  ''' </summary>
  ''' <param name="queryStringParams"></param>
  Friend Sub OnLoadStart(queryStringParams As Specialized.NameValueCollection)
    ' The restore request applies to one load only and is cleared below.
    If _restorePageState Then
      pageState = g_API.restoreThisPageState
    Else
      pageState = Nothing
    End If

    _restorePageState = False
    _dicIncludeHandlers.Clear()

  End Sub

  ''' <summary>
  ''' provides the include handler a chance to reset the pageState object, instance variables, and any other state information that requires
  ''' reset between "requests" within the include.
  ''' </summary>
  ''' <param name="inc"></param>
  ''' <param name="queryStringParams"></param>
  Friend Sub fireOnLoadStartForInclude(inc As IPageIncludeHandler, queryStringParams As Specialized.NameValueCollection)
    If TypeOf inc Is BaseIncludeHandler Then
      CType(inc, BaseIncludeHandler).OnLoadStart(Me, queryStringParams)
    Else
      inc.OnLoadStart(Me, queryStringParams)
    End If

  End Sub

#End Region

#Region "Multi Threading Support"

  ''' <summary>
  ''' From a worker thread the code is queued with BeginInvoke and this returns at once. On the UI
  ''' thread, or when there is no form, it runs inline on the caller's thread.
  ''' </summary>
  Public Sub runOnUIThread(code As invokeUIThread)
    If Not _appForm Is Nothing Then
      If Not _hostForm_CloseCompleted Then

        If _appForm.InvokeRequired Then
          _appForm.BeginInvoke(code)
        Else
          code.Invoke()
        End If
      End If
    Else
      code.Invoke()
    End If
  End Sub

  ''' <summary>
  ''' Blocks until the code has run and returns the delegate's result, whether it runs across
  ''' threads or inline on the UI thread. Any exception is shown in a message box and Nothing is
  ''' returned.
  ''' </summary>
  Public Function runOnUIThreadSync(code As invokeUIThreadSync) As Object
    Try
      If _hostForm_CloseCompleted Then
        Return Nothing
      Else
        If _appForm.InvokeRequired AndAlso Not _appForm.IsDisposed Then
          Return _appForm.Invoke(code)
        Else
          Return code.Invoke()
        End If
      End If
    Catch ex As Exception
      MsgBox($"Error attempting to access UI thread: {ex.Message}", _appName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Return Nothing
    End Try
    Return Nothing
  End Function

#End Region

#Region "Path Support"

  Public Function getPathRelativeToApp(path As String) As String
    Return System.IO.Path.Combine(_appDir, path)
  End Function

  Public Function getPathRelativeToBinApp(path As String) As String
    Return System.IO.Path.Combine(My.Application.Info.DirectoryPath & "\app", path)
  End Function

#End Region

#Region "Click Handler Support"

  Public Sub registerClickHandler(id As String, selector As String, callback As clickHandler)
    ' Re-registering an id replaces both its callback and its selector, and the whole list is sent
    ' to the page again.
    If _dicClickHandlerCallbacks.ContainsKey(id) Then
      _dicClickHandlerCallbacks.Remove(id)
    End If
    If _dicClickHandlerSelectors.ContainsKey(id) Then
      _dicClickHandlerSelectors.Remove(id)
    End If
    _dicClickHandlerCallbacks.Add(id, callback)
    _dicClickHandlerSelectors.Add(id, selector)
    updateClickHandlersListInPage()
  End Sub

  Private Sub updateClickHandlersListInPage()
    Dim sb As New StringBuilder()
    sb.Append("_e.clickHandlers = [];")
    Dim i As Integer = 0
    For Each kvp As KeyValuePair(Of String, String) In _dicClickHandlerSelectors
      ' Entries are indexed by position; the selector and id are placed in single quotes as is.
      sb.Append(String.Format("_e.clickHandlers[{0}] = [];", i))
      sb.Append(String.Format("_e.clickHandlers[{0}][0] = '{1}';", i, kvp.Value))
      sb.Append(String.Format("_e.clickHandlers[{0}][1] = '{1}';", i, kvp.Key))
      i += 1
    Next
    executeJavaScript(sb.ToString())
  End Sub

  Friend Sub fireClickHandler(id As String, node As HtmlNode)
    ' Attributes come from the node's first child, not the node itself. Repeated names, compared
    ' case-insensitively, keep the first value.
    Dim target As HtmlNode = node.ChildNodes(0)
    Dim attribs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    For Each attr As HtmlAttribute In target.Attributes
      If Not attribs.ContainsKey(attr.Name) Then
        attribs.Add(attr.Name, attr.Value)
      End If
    Next
    ' An id with no registered callback throws KeyNotFoundException.
    _dicClickHandlerCallbacks(id).Invoke(id, g_WebUI, If(target.Id, ""), attribs)
  End Sub

#End Region

#Region "common code to deal with form.closing()"

  Private Sub _hostForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles _appForm.FormClosing
    ' While the UI is disabled, closing is refused with a beep.
    If _uiDisabled Then
      Beep()
      e.Cancel = True
    End If
  End Sub

#End Region

#Region "Custom JS Events and callback handlers"

  Public Sub fireJSEventView(eventName As String, view As ViewData)
    If _webUI_Initialized Then
      runOnUIThread(Sub()
                    End Sub)
    End If

  End Sub

  Public Sub broadcastJSEvent(eventName As String, Optional args As Object = Nothing)
    'runCodeBroadcast all active handler code
    If TypeOf _activeHandler Is BasePageHandler Then
      ' The active page handler sees the event before the app handler; a plain IPageHandler has
      ' no HandleCustomEvent.
      DirectCast(_activeHandler, BasePageHandler).HandleCustomEvent(eventName, args)
    End If

    'lastly, call the app event handler
    If g_myApp IsNot Nothing Then
      g_myApp.HandleCustomEvent(eventName, args)
    End If

  End Sub

  Public Sub fireJSEvent(eventName As String, Optional args As Object = Nothing)
    If _webUI_Initialized Then
      ' This replaces the process-wide default settings, so every later JsonConvert call made
      ' without explicit settings uses them too.
      JsonConvert.DefaultSettings = Function()
                                      Dim settings = New JsonSerializerSettings()
                                      'prevent json.net from detecting object cycles -- which manifests itself with really large json blobs being created
                                      settings.PreserveReferencesHandling = PreserveReferencesHandling.None
                                      Return settings
                                    End Function

      ' The page and server handlers both receive the lowercased name.
      eventName = eventName.ToLower
      If args Is Nothing Then
        Me.executeJavaScript("$(document).trigger('" & eventName & "', {});")
      Else
        Dim s As String = JsonConvert.SerializeObject(args)
        ' The JSON goes in as a single-quoted string, so listeners get a string to parse. With no
        ' args they get an empty object instead.
        Me.executeJavaScript(String.Format("$(document).trigger('{0}', '{1}');", eventName, s.Replace("\", "\\").Replace("'", "\'")))
      End If
      broadcastJSEvent(eventName, args)
    End If

  End Sub

#Region "Persisted State Support "

  Public Sub persistState(state As Object)
    If _pageState.ContainsKey(_instanceID) Then
      _pageState(_instanceID) = state
    Else
      _pageState.Add(_instanceID, state)
    End If

  End Sub

  Public Sub persistState(instanceID As String, state As Object)
    If _pageState.ContainsKey(instanceID) Then
      _pageState(instanceID) = state
    Else
      _pageState.Add(instanceID, state)
    End If

  End Sub

#End Region

#End Region

#Region "offline short-circuit to handle client-side only menu navigation gracefully"

  ''' <summary>
  ''' put up the wait page
  ''' </summary>
  Friend Sub pleaseWaitHidden()
    If _modalMode Then
      HelperLib.adjustFormForCssThemeColors(_appForm, True)
      fireJSEvent("eui_modal_page_show")
    End If
  End Sub

  Friend Sub pleaseWaitShown()

  End Sub

#End Region

#Region " method to cause the main form to minimize and reset state "

  Friend Sub minimizeForm()
    runOnUIThreadSync(Function()
                        _appForm.WindowState = FormWindowState.Minimized
                        fireJSEvent("eui_os_form_minimize")
                        Return Nothing
                      End Function)
  End Sub

#End Region

#Region "DeferredExecution"

  Public Sub execDefer(de As deferExecDelegate, Optional delay_ms As Integer = 70, Optional args As Object = Nothing)
    'usage:
    'g_WebUI.execDefer(function(args) msgbox("hello"))
    ' The wait runs off the UI thread, so the form stays responsive; the delegate then runs on it.
    Threading.Tasks.Task.Delay(delay_ms).ContinueWith(Sub(t) runOnUIThread(Sub() de.Invoke(args)))
  End Sub

#End Region

#Region "Ctrl-O, Ctrl-R, w/Ctrl Zoom Level & fix for browser not autoclosing dropdowns"

  Private Sub _hostForm_MouseLeave(sender As Object, e As EventArgs) Handles _appForm.MouseLeave
    If _appForm.Cursor <> Cursors.Default Then
      _appForm.Cursor = Cursors.Default
    End If
  End Sub

#End Region

#Region "client-side history service"

  ''' <summary>
  ''' prevent the ability to navigate forward/back through history when a modal dialog is visible
  ''' </summary>
  ''' <returns></returns>
  Friend Function isBackButtonEnabled() As Boolean
    ' Navigating back is disabled while a modal dialog is shown, regardless of history.
    If _modalMode Then
      Return False
    Else
      Return _history.Count > 0
    End If

  End Function

  Friend Function isUIDisabled() As Boolean
    Return _uiDisabled
  End Function

  Public Sub HistoryPop()
    ' Popping an empty or unset history does nothing.
    If _history IsNot Nothing AndAlso _history.Count > 0 Then
      _history.Pop()
    End If
  End Sub

  Public Sub HistoryClear()
    If _history IsNot Nothing Then
      _history.Clear()
    End If
  End Sub

#End Region

#Region "Query String Support "

  Public ReadOnly Property url As String
    Get
      Return _url
    End Get
  End Property

  Public ReadOnly Property queryString As Specialized.NameValueCollection
    Get
      Return _q
    End Get
  End Property

#End Region

#Region "pending console message queuing"

  Public Sub addPendingConsoleMsg(msg As String, Optional typ As ConsoleMsg = ConsoleMsg.eui_Log)
    _pendingConsoleMessages.Add(New PendingConsoleMessage With {
                                .msg = msg,
                                .typ = typ
                                })

  End Sub

#End Region

#Region "capability to send a console message to the dev tools from vb.net - useful to see javascript exceptions "

  Public Sub devToolsConsoleMessage(msg As String, Optional typ As ConsoleMsg = ConsoleMsg.eui_Log)

    Dim t As String = ""
    Select Case typ
      Case ConsoleMsg.eui_Log

        t = "log"

      Case ConsoleMsg.eui_Info

        t = "info"

      Case ConsoleMsg.eui_Warning

        t = "warn"

    End Select

    ' msg goes into a double-quoted script string as is, so it must not contain double quotes,
    ' backslashes or line breaks. A type other than the three listed leaves t empty.
    Dim js As String = String.Format("console.{0}(""{1}"");", t, msg)
    executeJavaScript(js)

  End Sub

#End Region

#Region "show & hide browser"

  Public Sub hideBrowser()
    'used by showPleaseWait(), but reused in the waitpage feature as well
    If _showWaitPage Then
      g_WebUI.runOnUIThread(Sub()
                              _browserWait.Visible = True
                              _browserWait.Show()
                              _browserWait.BringToFront()
                              _browser.SendToBack()

                            End Sub)
    End If
  End Sub

  Public Sub showBrowser()
    'used by please wait page, but reused in the waitpage feature as well
    If Not _browserVisible Then
      If _appForm.InvokeRequired Then
        g_WebUI.runOnUIThread(Sub()
                                _browser.BringToFront()
                                ' Marked shown before SetFocus pumps messages: a wait page raised
                                ' meanwhile marks it hidden again, so that the next show runs.
                                _browserVisible = True

                                If _autoScaleUI AndAlso _showWaitPage Then
                                  _browserWait.Visible = False
                                End If

                                If _browserSplash IsNot Nothing Then
                                  _browserSplash.Hide()
                                End If

                                bringControlsToFront()
                                _browser.Focus()
                                SetFocus()
                                _browser.Select()
                                _browser.GetBrowserHost().SetFocus(True)
                                ' The body fades in only in modal mode and never on the first
                                ' load.
                                If _modalMode AndAlso Not _initialLoad Then
                                  executeJavaScript("$('body').fadeIn(500);")
                                End If
                                If _showWaitPage Then
                                  _browserWait.SendToBack()
                                End If

                                _initialLoad = False

                              End Sub)
      Else

        _browser.BringToFront()
        _browserVisible = True

        If _autoScaleUI AndAlso _showWaitPage Then
          _browserWait.Visible = False
        End If

        If _browserSplash IsNot Nothing Then
          _browserSplash.Hide()
        End If

        bringControlsToFront()
        _browser.Focus()
        SetFocus()
        _browser.Select()
        _browser.GetBrowserHost().SetFocus(True)

        If _modalMode AndAlso Not _initialLoad Then
          executeJavaScript("$('body').fadeIn(500);")
        End If

        _initialLoad = False
      End If
    End If

  End Sub

#End Region

  Friend Sub showPleaseWait()
    If Not _showWaitPage Then Return
    hideBrowser()
    _browserVisible = False
    pleaseWaitShown()
  End Sub

  ''' <summary>
  ''' App is responsible for calling this function, so that we can update the status of the wait page
  ''' </summary>
  Friend Sub hidePleaseWait()
    showBrowser()
    pleaseWaitHidden()
  End Sub

#Region "function to quickly 'find' the best resolution to fit gracefully on the current monitor"

  ''' <summary>
  ''' Returns the first perfect-fit maximized entry, or (Nothing, -1) when there is none or the list
  ''' is unset.
  ''' </summary>
  Private Function getPerfectFitMaximized() As (r As AuResolution, index As Integer)
    Dim rezGuess As AuResolution = Nothing
    Dim rezIdxGuess As Integer = 0

    If _compatibleResolutions IsNot Nothing Then
      'find the perfect fit maximized winner, if any
      For Each rez As AuResolution In _compatibleResolutions
        If rez.perfectFitMaximized Then
          rezGuess = rez
          rezIdxGuess = rez.index
          Return (rezGuess, rezIdxGuess)
        End If
      Next

    End If
    Return (Nothing, -1)
  End Function
  Private Function getResolutionTargetExactFit() As (r As AuResolution, index As Integer)
    Dim rezGuess As AuResolution = Nothing
    Dim rezIdxGuess As Integer = 0
    'find the exact pixel match
    For Each rez As AuResolution In _compatibleResolutions
      If rez.use AndAlso rez.w = getWidthHtForCommonRez(_resolutionTarget).Item1 AndAlso rez.h = getWidthHtForCommonRez(_resolutionTarget).Item2 Then
        rezIdxGuess = rez.index
        rezGuess = _compatibleResolutions(rezIdxGuess)
        Return (rezGuess, rezIdxGuess)
      End If
    Next
    Return Nothing
  End Function
  Private Function getBestFitWindowed() As (r As AuResolution, index As Integer)
    Dim rezIdxGuess As Integer = 0
    Dim rezGuess As AuResolution = Nothing
    'what about a user that maximized the form. if we go back and force windowed mode,
    'it means that for every single resolution they can go to we will try from the largest down.
    'which is maybe not ideal
    'look for the best first fit
    For Each rez As AuResolution In _compatibleResolutions
      ' Compared against the primary display's working area, not the screen the app last closed
      ' on.
      If Not rez.maximized AndAlso rez.use AndAlso rez.h <= _gfx.PrimaryDisplay.physical.workingArea.h AndAlso rez.w <= _gfx.PrimaryDisplay.physical.workingArea.w Then
        'quasi hack job, need to calc the next largest and recommend that instead
        If rez.index + 4 < _compatibleResolutions.Count - 4 Then
          rezIdxGuess = rez.index + 4
        ElseIf rez.index + 2 < _compatibleResolutions.Count - 2 Then
          rezIdxGuess = rez.index + 2
        Else
          rezIdxGuess = rez.index
        End If
        rezGuess = _compatibleResolutions(rezIdxGuess)
        Return (rezGuess, rezIdxGuess)
      End If
    Next
    Return (Nothing, -1)
  End Function

  Private Function getBestLetterBox() As (r As AuResolution, index As Integer)
    Dim rezGuess As AuResolution = Nothing
    Dim rezIdxGuess As Integer = 0
    For Each rez In _compatibleResolutions
      'find the letter boxed winner
      If rez.maximized AndAlso Not rez.perfectFitMaximized AndAlso rez.centerBrowser Then
        rezGuess = rez
        rezIdxGuess = rez.index
        Return (rezGuess, rezIdxGuess)
      End If
    Next

    Return (Nothing, -1)
  End Function

  Private Function initFixedRezSupport() As Boolean

    _currentRezIdx = -1
    'the largest fixed resolution supported by the form will generally be the authored res
    '_targetFixedResolutionWidth/Height are set in internalCreateForm() from the AppForm designer

    Dim found As Boolean = False

    Dim rez As AuResolution = _metabase.QuerySingleOrDefault(Of AuResolution)("select * from rez_all where w = @w and h = @h", Au.DataAccess.SQLite.ToParams(
          "w", _targetFixedResolutionWidth, "h", _targetFixedResolutionHeight))

    If rez IsNot Nothing Then
      ' Candidates share the authored size's desc and r and are no larger than the screen last
      ' closed on, biggest area first, so index 0 is the largest. _screenLastClosedOn must be set
      ' before this runs.
      _compatibleResolutions = _metabase.Query(Of AuResolution)("select * from rez_all where desc = @d and r = @r and w <= @w and h <= @h order by (w * h) desc", Au.DataAccess.SQLite.ToParams(
                                               "d", rez.desc, "w", _screenLastClosedOn.Bounds.Width, "h", _screenLastClosedOn.Bounds.Height, "r", rez.r))

      Dim idx As Integer = 0
      Dim bestFitFound As Boolean = False

      For Each rez2 As AuResolution In _compatibleResolutions
        rez2.index = idx
        ' Scale relative to the authored width, e.g. authored 1920 and candidate 1280 give a zoom
        ' of 0.6667.
        rez2.zoom = CDec(rez2.w) / _targetFixedResolutionWidth

        If rez2.w <= _screenLastClosedOn.WorkingArea.Width AndAlso rez2.h <= _screenLastClosedOn.WorkingArea.Height Then
          If rez2.w <= _screenLastClosedOn.WorkingArea.Width AndAlso rez2.h <= _screenLastClosedOn.WorkingArea.Height Then
            'windowed - fits inside the working area
            rez2.maximized = False
            rez2.centerBrowser = False
            rez2.perfectFitMaximized = False
            ' Each matching candidate overwrites _currentRezIdx, and the list runs from largest to
            ' smallest, so the last one to set it wins.
            _currentRezIdx = idx
          ElseIf rez2.w = _screenLastClosedOn.Bounds.Width AndAlso rez2.h = _screenLastClosedOn.Bounds.Height Then
            'covers screen and taskbar completely
            rez2.maximized = True
            rez2.centerBrowser = False
            If found Then
              rez2.use = False
            Else
              rez2.use = True
              found = True
            End If
          Else
            'if we reach this point we really need to gracefully degrade the app for the environment. 
            'implies the display is running a very low resolution to warrent resolutions smaller than 1280x720
            'or the user moved to a new display while the app was closed
            'we really want to recommend the best "window mode" fit we can come up with
            If Not bestFitFound Then
              rez2.bestWorkingAreaFit = True
              bestFitFound = True
            End If
          End If
        Else
          'designed for fullscreen experience
          rez2.maximized = True

          If rez2.w = _screenLastClosedOn.WorkingArea.Width AndAlso rez2.h = _screenLastClosedOn.WorkingArea.Height Then
            'perfect fit - designed for fullscreen experience and machine supports the full fullscreen experience
            If Not found Then
              found = True
              rez2.maximized = True
              rez2.centerBrowser = False
              rez2.perfectFitMaximized = True
              _currentRezIdx = idx
            Else
              rez2.use = False
            End If
          Else
            If Not found Then
              found = True
              rez2.maximized = True
              rez2.centerBrowser = True
              rez2.perfectFitMaximized = False
              _currentRezIdx = idx
            Else
              rez2.use = False
            End If
          End If
        End If

        ' This runs after the branches above, so the final use flag depends only on the 1280x720
        ' minimum.
        If rez2.h >= 720 AndAlso rez2.w >= 1280 Then
          rez2.use = True
        Else
          rez2.use = False
        End If

        idx = idx + 1
      Next

      ' No maximized candidate exists, so a maximized, centered copy of the largest one goes in
      ' front. The copy keeps index 0 and the others, the chosen one too, move one place down, so
      ' rez.index keeps matching list position. With no candidate at all there is nothing to copy.
      If Not compatibleResolutionsHasMaximizedOption() AndAlso _compatibleResolutions.Count > 0 Then
        'no option for BIGGEST window on desktop found
        'ergo, we need to engage same logic used above to force the form to be center screen at the largest available window size
        'need a deep copy
        Dim newRez = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AuResolution)(Newtonsoft.Json.JsonConvert.SerializeObject(_compatibleResolutions(0)))

        For Each rez4 As AuResolution In _compatibleResolutions
          rez4.index += 1
        Next
        If _currentRezIdx <> -1 Then _currentRezIdx += 1

        newRez.maximized = True
        newRez.centerBrowser = True
        _compatibleResolutions.Insert(0, newRez)
      End If

      'ah ha, if the user has previously saved a specific resolution idx, then we'll try to restore that resolution
      If _desktopResolutionMatchesLastRun Then
        If getSetting("_currentRezIdx", -1) <> -1 Then
          _currentRezIdx = getSetting("_currentRezIdx", -1)
        End If
      End If

      ' Succeeds whenever any index is selected; it falls back to 0, the largest candidate, when
      ' none was picked.
      If _currentRezIdx = -1 AndAlso _compatibleResolutions.Count >= 1 Then
        _currentRezIdx = 0
        Return True
      ElseIf _currentRezIdx <> -1 Then
        Return True
      Else
        Return False

      End If
    Else
      'error - project _resolutionTarget is not in the rez_all table
      Return False
    End If

  End Function

  Private Function compatibleResolutionsHasMaximizedOption() As Boolean
    For Each rez As AuResolution In _compatibleResolutions
      If rez.maximized Then
        Return True
      End If
    Next
    Return False
  End Function

  Public Sub findBestRezFit()

    Dim iBest = _currentRezIdx  'defaut to current resolution

    ' The desired index equals the current one, so scaleUI is asked to reapply it after a 70 ms
    ' deferral.
    execDefer(Sub(args) scaleUI(New With {.currentRezIdx = _currentRezIdx, .desiredRezIdx = iBest}), 70, Nothing)
    'the only real job of this function is to dispatch to SetUIResolution
    'if the idx is invalid for some reason, just skip and use the idx listed in the user's settings
  End Sub

  ''' <summary>Applies args.desiredRezIdx, an entry of the resolution list.</summary>
  Private Sub scaleUI(args As Object)
    SetUIResolution(args.desiredRezIdx)
  End Sub

  ''' <summary>Applies entry idx of GetSupportedUIResolutions(); an index outside the list is skipped.</summary>
  Public Sub SetUIResolution(idx As Integer)
    If idx < 0 OrElse idx >= _compatibleResolutions.Count Then Return
    _currentRezIdx = idx
    ' Applied even when the index is unchanged: the form was resized by hand.
    _prevRezIndex = -99
    updateUIWithCurrentResolution(True, False)
  End Sub

  Public Function GetSupportedUIResolutions() As List(Of AuResolution)
    Return _compatibleResolutions
  End Function

#End Region

#Region "read a page resource from disk"

  Private Function readPageResource(url As String) As HtmlNode
    'first, figure out if the resource is coming from the disk or from core.dll
    Dim disk As Boolean = url.StartsWith("tmp://")
    Dim resourceName As String = ""
    Utils.getResourceNameFromURL(url, resourceName)
    Dim q As Specialized.NameValueCollection

    If resourceName.Length > 0 Then
      q = System.Web.HttpUtility.ParseQueryString(resourceName)
      q = HttpUtility.ParseQueryString(resourceName)
    End If

    Dim readFromDisk As Boolean = True 'breaking change 2/2017 (was False)

    If url.StartsWith("http://clr/") Then
      url = url.Replace("http://clr/", "clr://")
      readFromDisk = False
    End If

    If url.StartsWith("http://eui/") Then
      url = url.Replace("http://eui/", "clr://")
      readFromDisk = False
    End If


    If url.StartsWith("http://page/") Then
      readFromDisk = False
    End If

    If url.StartsWith("tmp://") Then
      readFromDisk = False
    End If

    Dim html As String = ""
    If readFromDisk Then

      'best practice. read some highly trivial clientside resource off the dev disk
      'every other resource gets read from the embedded .dll resources
      'except in debug mode.
      If url.ToLower.StartsWith("http://") OrElse url.ToLower.StartsWith("https://") Then
        'do nothing for now
        readFromDisk = True
      Else

        If ReadResourcesFromDisk Then
          html = Utils.readTextResourceFromDisk("clr", url, AppDir, "", "")

        Else
          html = Utils.readTextResource("clr", url, "")

        End If
      End If

      'restored 08/21/2020
    ElseIf ReadResourcesFromDisk OrElse disk Then
      'IMPORTANT: if the default handler is in use, and not a custom eui developer provided handler, then
      'all js/image/font/css social media resources will be pulled straight off the dev disk
      'vs being extracted from a resource stream within the resource core.dll for cefsharp
      'this "hack" makes the developer experience far easier, as "debugging" single files disconnected from
      'the app context can be done 100x times faster through the browser than through the app
      'restart debug cycles.
      If Not disk Then
        'provided by eui/form1.vb::app_BuildingStarted
        html = Utils.readTextResourceFromDisk("clr", url, AppDir, "", "")
      Else
        'risky, but only enabled in development environments
        Dim tmp As String = url
        ' Only the scheme is stripped, "/" becomes "\", and "%20" is decoded; other escape
        ' sequences are left encoded in the file name.
        tmp = tmp.Replace("tmp://", "").Replace("/", "\")
        tmp = Path.Combine(g_WebUI.AppData_temp_dir, tmp)
        If tmp.EndsWith("\") Then tmp = Left(tmp, tmp.Length - 1)

        tmp = tmp.Replace("%20", " ")
        Dim tmpFull As String = Path.Combine(g_WebUI.AppDir, tmp)
        If isPathInsideFolder(Path.Combine(g_WebUI.AppDir, g_WebUI.AppData_temp_dir), tmpFull) Then
          html = Utils.readResourceFromDiskAbsolutePathAsString(tmpFull)
        End If

      End If

    Else
      'every other resource gets read from the embedded .dll resources
      html = Utils.readTextResource("clr", url, "")
    End If

    Dim doc As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument
    ' An empty resource gives Nothing rather than an empty document, so callers must handle
    ' Nothing.
    If html.Length > 0 Then
      doc.LoadHtml(html)
      Return doc.DocumentNode
    Else
      Return Nothing
    End If

  End Function

#End Region

#Region "access resources on disk from the 'serve_resource_from_disk private API'"

  ''' <summary>
  ''' The Form that hosts the jalsaRix web view. Can be used by devs to add their own customizations.
  ''' </summary>
  ''' <returns></returns>
  Public ReadOnly Property HostForm As EUIAppForm
    Get
      Return _appForm
    End Get
  End Property

#End Region

#Region " Start and Stop Owned Timer "

  Public Function ActivateTimer(interval_milliseconds As Integer) As Boolean

    Dim fRet As Boolean = False

    runOnUIThreadSync(Function()
                        'setting the timer before the form's handle is created is too early and throws an exception
                        If _appForm Is Nothing OrElse Not _appForm.IsHandleCreated Then
                          Return Nothing
                        Else
                          _appForm.Timer1.Interval = interval_milliseconds
                          ' EUIAppForm's Timer1_Tick hands each tick to TimerTick.
                          _appForm.Timer1.Enabled = True
                          fRet = True
                          Return Nothing
                        End If
                      End Function)
    Return fRet

  End Function

  Public Sub DisableTimer()
    If _appForm.Timer1.Enabled Then
      _appForm.Timer1.Enabled = False
    End If

  End Sub

#End Region

End Class
