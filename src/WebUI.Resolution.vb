' Moves the window between entries of _compatibleResolutions, routes mouse, key and IME messages
' from the subclassed browser window, binds .NET objects to JavaScript names on request, and
' builds jQuery snippets for the loaded page. The resolution methods only change _currentRezIdx
' and then call updateUIWithCurrentResolution, which resizes the form and browser on the UI thread
' only when that index differs from _prevRezIndex. increaseRezToMaximize saves the current index
' and form position so that decreaseToWindowed can bring both back. The window callback keeps
' press and drag state across messages to move the form by its custom title strip, then passes
' each message to checkForSpecialProcessing for Ctrl tracking and page activation. Most DOM
' helpers return the script they build, so a caller can pass exec False and run it later.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices.ComTypes
Imports CefSharp
Imports CefSharp.Handler

Imports CefSharp.WinForms
Imports System.Runtime.InteropServices
Imports System.Web
Imports JalsaRix.MiscUtils

Partial Public Class WebUI
    Implements CefSharp.IRenderProcessMessageHandler
    Implements CefSharp.IKeyboardHandler
    Implements CefSharp.IContextMenuHandler
    Implements CefSharp.IRequestHandler
    Implements CefSharp.IDisplayHandler

    ''' <summary>
    ''' Form Left and Top, saved by increaseRezToMaximize together with _saveRezForRestore and
    ''' applied by decreaseToWindowed after it has resized the form.
    ''' </summary>
    Private _saveRezForRestore_x As Integer
    Private _saveRezForRestore_y As Integer

#Region "UI"
    ''' <summary>
    ''' Without auto-scale this only takes a maximized form back to Normal. With auto-scale it uses
    ''' the entry saved before maximizing if there is one. Otherwise it takes the entry one past the
    ''' first usable non-maximized entry, unless that entry is the last. For entries [0 maximized, 1
    ''' usable, 2 usable] the result is 2. If no entry matches, the current index is stepped by one
    ''' in the same way.
    ''' </summary>
    Friend Sub decreaseToWindowed()

        ' Position counter for the search loop further down, which walks the list with For Each.
        Dim indx As Integer = 0
        ' The form is resized by Windows here rather than by a resolution entry, so the index
        ' search is skipped.
        If Not _autoScaleUI Then
            runOnUIThreadSync(Function()
                                  If _appForm.WindowState = FormWindowState.Maximized Then
                                      _appForm.WindowState = FormWindowState.Normal
                                      ' With auto-scale off, this can only dock the browser to
                                      ' fill the form, and no toast is shown.
                                      updateUIWithCurrentResolution(True, False)
                                      messagePumpAll(1)
                                      handleResizeEnd()
                                  End If
                                  Return Nothing
                              End Function)
            updateTitleBarIcons()
            Exit Sub
        End If


        ' Return to the size and place saved before maximizing; resetting the marker makes the
        ' next call search the list instead.
        Dim restorePlace As Boolean = (_saveRezForRestore <> -1)
        If _saveRezForRestore <> -1 Then
            _currentRezIdx = _saveRezForRestore
            _saveRezForRestore = -1
        Else
            'find next safe float rez
            For Each resolution As AuResolution In _compatibleResolutions
                ' The first usable entry that is not maximized stops the search. If no entry
                ' matches, _currentRezIdx keeps its old value.
                If resolution.use AndAlso Not resolution.maximized Then
                    _currentRezIdx = indx
                    Exit For
                End If
                indx += 1
            Next

            ' Moves one entry further along the list. Decreasing sizes treat higher indices as
            ' smaller.
            If _currentRezIdx < _compatibleResolutions.Count - 1 Then
                _currentRezIdx += 1
            End If
        End If

        updateUIWithCurrentResolution(True, True)
        ' This comes after the resize because updateUIWithCurrentResolution centers the form.
        ' Setting the saved Location here replaces that centering with the place the window had
        ' before it was maximized.
        If restorePlace Then
            runOnUIThreadSync(Function()
                                  _appForm.Location = New Point(_saveRezForRestore_x, _saveRezForRestore_y)
                                  Return Nothing
                              End Function)
        End If
        updateTitleBarIcons()
    End Sub
    ''' <summary>
    ''' Jumps straight to the entry returned by getLargestNonMaximzedAutoScaleRez, using its index
    ''' field, instead of stepping through the list. A toast follows under the usual conditions of
    ''' updateUIWithCurrentResolution.
    ''' </summary>
    Friend Sub setToLargestWindowed()
        Dim largestWindowed As AuResolution = getLargestNonMaximzedAutoScaleRez()
        _currentRezIdx = largestWindowed.index
        updateUIWithCurrentResolution(True, True)
        updateTitleBarIcons()
    End Sub

    ''' <summary>
    ''' The loop has no Exit For, so it ends on the last usable non-maximized entry, which is the
    ''' smallest size by the list's order. If no entry qualifies, the index is left unchanged and
    ''' the update does nothing.
    ''' </summary>
    Friend Sub shrinkRezToSmallestSize()
        Dim indx As Integer = 0
        For Each resolution As AuResolution In _compatibleResolutions
            If resolution.use AndAlso Not resolution.maximized Then
                _currentRezIdx = indx
            End If
            indx += 1
        Next
        updateUIWithCurrentResolution(True, True)
        updateTitleBarIcons()
    End Sub
    ''' <summary>
    ''' Marks the DOM animation for a second position pass. Then, unless the form is minimized, it
    ''' waits until deferPending clears before it syncs the maximized flag and the title-bar icons.
    ''' </summary>
    Friend Sub WindowStateChanged(ByVal state As FormWindowState)

        ModGlobals.g_WebUI.runOnUIThread(Sub()
                                             If g_WebUI.DOMAnimation IsNot Nothing Then
                                                 g_WebUI.DOMAnimation._secondPassPositionAdjust = True
                                             End If

                                             ' A minimized window is checked again when it is restored.
                                             If state = FormWindowState.Minimized Then Exit Sub
                                             ' Polls every 50 ms. deferPending clears itself 2000
                                             ' ms after _deferPending was set, so the wait cannot
                                             ' run past about two seconds from that mark.
                                             While g_WebUI.deferPending()
                                                 Threading.Thread.Sleep(50)
                                                 Threading.Thread.Yield()
                                             End While

                                             validateLastFormState()
                                         End Sub)
    End Sub

    ''' <summary>Once the window is no longer minimized: the maximized flag and the title-bar icons follow its state.</summary>
    Private Sub validateLastFormState()
        _prevMax = (_appForm.WindowState = FormWindowState.Maximized)
        updateTitleBarIcons()
    End Sub

    ''' <summary>
    ''' Without auto-scale the form is simply maximized. With auto-scale the current index and form
    ''' position are saved for decreaseToWindowed, and then the first usable maximized entry becomes
    ''' current. If the list has no such entry, the index stays where it is.
    ''' </summary>
    Friend Sub increaseRezToMaximize()
        Dim indx As Integer
        If Not _autoScaleUI Then
            runOnUIThread(Sub()
                              maximizeFormAndUpdateUI()
                          End Sub)
            Exit Sub
        End If

        ' With no current entry (-1), any earlier saved index and position are kept rather than
        ' overwritten with -1.
        If _currentRezIdx <> -1 Then
            'record the last valid resolution before maximizing
            _saveRezForRestore = _currentRezIdx

            'record the location of the machine before maximize to restore
            _saveRezForRestore_x = _appForm.Left
            _saveRezForRestore_y = _appForm.Top
        End If

        indx = 0
        For Each resolution As AuResolution In _compatibleResolutions
            If resolution.use AndAlso resolution.maximized Then
                _currentRezIdx = indx
                Exit For
            End If
            indx += 1
        Next

        updateUIWithCurrentResolution(True, True)
        updateTitleBarIcons()
    End Sub
    ''' <summary>
    ''' Larger sizes lie at lower indices, so the index moves down by steps, skipping unusable
    ''' entries and stopping at 0. Example: at index 3 with steps 1, if entry 2 is unusable and
    ''' entry 1 is usable, the result is 1. Landing on a maximized entry above 0 sends the index to
    ''' 0 instead. At index 0 on a form that is not maximized, the form is maximized. At -1 nothing
    ''' changes.
    ''' </summary>
    Public Sub increaseRez(Optional steps As Integer = 1)
        'increase resolution but ONLY go to maximized window but not a lower rez
        saveLastFormPosition()
        'find next safe size
        If _currentRezIdx > 0 Then
            ' The body runs at least once, so the index always moves before the use test. Clamping
            ' at 0 leaves the loop even if entry 0 is not usable.
            Do
                _currentRezIdx -= steps
                If _currentRezIdx < 0 Then
                    _currentRezIdx = 0
                    Exit Do
                End If
            Loop While Not _compatibleResolutions(_currentRezIdx).use

            ' A maximized entry reached by stepping is not kept; only index 0 or an explicit
            ' maximize gives a maximized size.
            If _compatibleResolutions(_currentRezIdx).maximized Then
                'dont go to maximized window size
                If _currentRezIdx > 0 Then
                    _currentRezIdx = 0
                End If
            End If
            updateUIWithCurrentResolution(True, True)
            Exit Sub
        End If
        ' This branch is reached only at index 0, or after clamping there, because the branch
        ' above exits when it has run.
        If _currentRezIdx = 0 Then
            If Not _appForm.WindowState = FormWindowState.Maximized Then
                increaseRezToMaximize()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves toward higher indices, which are smaller sizes. From a maximized entry it skips every
    ''' further maximized entry. From a windowed entry it skips unusable ones. Running off the end
    ''' restores the starting index, so the later update sees no change and does nothing.
    ''' </summary>
    Public Sub decreaseRez(Optional steps As Integer = 1)
        ' As in increaseRez, with no current entry nothing happens.
        If _currentRezIdx = -1 Then Exit Sub
        Dim currentRezIndex As Integer = _currentRezIdx
        saveLastFormPosition()
        ' A multi-step move that would pass the end falls back to single steps. Example: with 5
        ' entries, index 3 and steps 3, 3+3 > 4, so steps becomes 1.
        If _currentRezIdx + steps > _compatibleResolutions.Count - 1 Then
            steps = 1
        End If
        If _compatibleResolutions(_currentRezIdx).maximized Then
            Do
                _currentRezIdx += steps
                ' In a Do...Loop While, Continue Do jumps to the Loop While test, so an in-range
                ' single step is checked against the loop condition like any other step.
                If steps = 1 Then
                    If _currentRezIdx <= _compatibleResolutions.Count - 1 Then
                        Continue Do
                    Else
                        _currentRezIdx = currentRezIndex
                        Exit Do
                    End If
                Else
                    ' With larger steps, only passing the end stops the loop early; in range, the
                    ' Loop While test decides as usual.
                    If _currentRezIdx > _compatibleResolutions.Count - 1 Then
                        _currentRezIdx = currentRezIndex
                        Exit Do
                    End If
                End If

            Loop While _compatibleResolutions(_currentRezIdx).maximized
            updateUIWithCurrentResolution(True, True)
        Else
            Dim curIndx = _currentRezIdx
            ' At the last index there is nowhere smaller to go, so no update is made.
            If _currentRezIdx < _compatibleResolutions.Count - 1 Then
                'find next safe size
                Do
                    _currentRezIdx += steps
                    If steps = 1 Then
                        If _currentRezIdx <= _compatibleResolutions.Count - 1 Then
                            Continue Do
                        Else
                            _currentRezIdx = curIndx
                            Exit Do
                        End If
                    Else
                        If _currentRezIdx > _compatibleResolutions.Count - 1 Then
                            _currentRezIdx = curIndx
                            Exit Do
                        End If
                    End If
                Loop While Not _compatibleResolutions(_currentRezIdx).use
                updateUIWithCurrentResolution(True, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Under auto-scale, font size and title icons are refreshed on every call. The form and
    ''' browser are resized only when _currentRezIdx differs from _prevRezIndex, so a second call
    ''' with the same index only does that refresh. _currentRezIdx must index _compatibleResolutions
    ''' whenever it differs from _prevRezIndex.
    ''' </summary>
    Private Sub updateUIWithCurrentResolution(Optional centerTheForm As Boolean = True, Optional showRezToastMsg As Boolean = False)

        If _autoScaleUI Then
            updateFontSize()
            updateTitleBarIcons()
        End If

        If _currentRezIdx <> _prevRezIndex Then

            Dim resizeResult As Boolean = runOnUIThreadSync(Function()
                                                                'SHOULD ONLY BE ONE ACTION ON THE UI THREAD
                                                                ' Without auto-scale the browser fills the form; with it the
                                                                ' form takes the entry's size (or is maximized) and the browser
                                                                ' the entry's size, letterboxed when the entry says so.
                                                                Dim rez As AuResolution = _compatibleResolutions(_currentRezIdx)
                                                                If Not _autoScaleUI Then
                                                                    _browser.Dock = DockStyle.Fill
                                                                    Return True
                                                                End If
                                                                If rez.maximized Then
                                                                    _appForm.WindowState = FormWindowState.Maximized
                                                                Else
                                                                    _appForm.WindowState = FormWindowState.Normal
                                                                    _appForm.Size = New Size(rez.w, rez.h)
                                                                    If centerTheForm Then CenterForm(_appForm)
                                                                End If
                                                                ' The browser takes the entry's size even when the
                                                                ' form is maximized, so a smaller entry leaves a
                                                                ' border around it.
                                                                updateBrowserDimensions(rez.w, rez.h)
                                                                ' Only a maximized entry that asks for it is
                                                                ' centered on the display. Every other case pins the
                                                                ' browser to the form's top-left, and the wait page
                                                                ' copies its bounds.
                                                                If rez.maximized AndAlso rez.centerBrowser Then
                                                                    CenterBrowser(rez)
                                                                Else
                                                                    _browser.Location = Point.Empty
                                                                    If _showWaitPage Then _browserWait.Bounds = _browser.Bounds
                                                                End If
                                                                Return True
                                                            End Function)

            If _autoScaleUI Then
                ' While Ctrl is held the toast is postponed: _rezChanged marks it, and
                ' checkForSpecialProcessing shows it when Ctrl is released.
                If showRezToastMsg AndAlso Not _ctrlKeyDown Then
                    showRezToast(_compatibleResolutions(_currentRezIdx))
                ElseIf showRezToastMsg Then
                    _rezChanged = True
                End If
            End If
            ' Recorded after the resize, so the next call with the same index skips the UI-thread
            ' work.
            _prevRezIndex = _currentRezIdx
        End If
    End Sub
    ''' <summary>
    ''' Passes the size to the static Chromium resize helper, run synchronously on the UI thread.
    ''' </summary>
    Private Sub updateBrowserDimensions(w As Integer, h As Integer)

        runOnUIThreadSync(Function()
                              JalsaRix.WebUIStatic.ResizeChromiumEx(_browser, w, h)
                              Return Nothing
                          End Function)
    End Sub
    ''' <summary>
    ''' Navigates again to the current _url.
    ''' </summary>
    Public Sub refreshPage()
        Nav(_url, False, 0, False, True)
    End Sub
#End Region

#Region "MenuStrip"
    ''' <summary>
    ''' Clears the whole context menu of the form, on the UI thread.
    ''' </summary>
    Public Sub ClearContextMenuItem(id As String, text As String)
        runOnUIThread(Sub()
                          _appForm.ClearContextMenu()
                      End Sub)
    End Sub
    Public Sub AddContextMenuItem(id As String, text As String, Optional shortcutKeyDisplayString As String = "")
        runOnUIThread(Sub()
                          ' Comparing with = treats Nothing as equal to an empty string, so a
                          ' Nothing argument reaches the form as "".
                          If shortcutKeyDisplayString = vbNullString Then
                              shortcutKeyDisplayString = ""
                          End If
                          _appForm.AddContextMenuItem(id, text, shortcutKeyDisplayString)
                      End Sub)
    End Sub

#End Region

#Region "Debug"
    ''' <summary>
    ''' Makes the debug browser visible, waits 100 ms, then loads the DevTools target list (/json)
    ''' from the local remote-debugging port. g_showedDevToolsForDebugger records that this has
    ''' happened.
    ''' </summary>
    Public Sub ShowDevTools()
        ' Without allowDevTools there is no debug browser: nothing to show.
        If _browserHeadlessDebug Is Nothing Then Return
        g_showedDevToolsForDebugger = True
        runOnUIThreadSync(Function()
                              _browserHeadlessDebug.Visible = True
                              Threading.Thread.Sleep(100)
                              _browserHeadlessDebug.Load(String.Format("http://localhost:{0}/json", _debuggingPort))
                              Return Nothing
                          End Function)
    End Sub
#End Region

#Region "Context Menu Handler"
    ''' <summary>
    ''' Clearing the model removes every built-in Chromium menu item. Right clicks reach the page
    ''' instead through the eui_os_mouse_context_menu event raised in the window subclass.
    ''' </summary>
    Public Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel) Implements IContextMenuHandler.OnBeforeContextMenu
        model.Clear()
    End Sub
    ''' <summary>
    ''' False leaves every menu command to CefSharp's default handling.
    ''' </summary>
    Public Function OnContextMenuCommand(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, commandId As CefMenuCommand, eventFlags As CefEventFlags) As Boolean Implements IContextMenuHandler.OnContextMenuCommand
        Return False
    End Function
    Public Sub OnContextMenuDismissed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame) Implements IContextMenuHandler.OnContextMenuDismissed
    End Sub
    ''' <summary>
    ''' False lets CefSharp run its default menu display with the model that OnBeforeContextMenu has
    ''' emptied.
    ''' </summary>
    Public Function RunContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel, callback As IRunContextMenuCallback) As Boolean Implements IContextMenuHandler.RunContextMenu
        Return False
    End Function
#End Region

#Region "Global Obects"
    ''' <summary>
    ''' Global state lives in _api; these two methods only forward to it.
    ''' </summary>
    Public Sub setGlobalState(key As String, o As Object)
        _api.setGlobalState(key, o)
    End Sub
    Public Function getGlobalState(key As String, Optional defaultVal As Object = Nothing) As Object
        Return _api.getGlobalState(key, defaultVal)
    End Function
    Public Function API() As API
        Return _api
    End Function
    Public Sub foo()
        MsgBox("foo", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub
    ''' <summary>
    ''' Runs when page script asks for a bound object by name and registers whatever .NET object
    ''' answers to that name. All objects are async-bound, and CamelCaseJavascriptNames False keeps
    ''' .NET member names as written in JavaScript. The active handler, modals and includes are each
    ''' matched under their bound name or type name. Fixed names follow, and _dicExposed is searched
    ''' only when nothing else was registered.
    ''' </summary>
    Private Sub _repo_ResolveObject(ByVal sender As Object, ByVal e As CefSharp.Event.JavascriptBindingEventArgs) Handles _repo.ResolveObject

        Dim registered As Boolean = False
        Dim registerOptions As BindingOptions = New BindingOptions With {.CamelCaseJavascriptNames = False}

        'register BasePageHandler

        If _activeHandler IsNot Nothing Then
            If e.ObjectName = getActiveHandlerJSBoundObjectName() OrElse
                   e.ObjectName = TypeName(_activeHandler) Then
                ' Each of the handler's two names is checked on its own, so a repeated request
                ' registers neither name twice.
                If Not e.ObjectRepository.IsBound(getActiveHandlerJSBoundObjectName()) Then
                    e.ObjectRepository.Register(getActiveHandlerJSBoundObjectName, _activeHandler, isAsync:=True, options:=registerOptions)
                    registered = True
                End If
                If Not e.ObjectRepository.IsBound(TypeName(_activeHandler)) Then
                    e.ObjectRepository.Register(TypeName(_activeHandler), _activeHandler, isAsync:=True, options:=registerOptions)
                    registered = True
                End If
            End If
        End If

        'register All Modals
        For Each kvp As KeyValuePair(Of String, PageModalData) In _dicPageModals
            Dim modalName As String = getModalBoundObjectName(kvp.Value.IPageModal)
            ' The second test makes the match case-insensitive, so "mymodal" finds a modal bound
            ' as "MyModal".
            If (e.ObjectName = modalName OrElse e.ObjectName.ToLower = modalName.ToLower) Then
                If kvp.Value.IPageModal IsNot Nothing Then
                    e.ObjectRepository.Register(getModalBoundObjectName(kvp.Value.IPageModal), kvp.Value.IPageModal, isAsync:=True, options:=registerOptions)
                    e.ObjectRepository.Register(TypeName(kvp.Value.IPageModal), kvp.Value.IPageModal, isAsync:=True, options:=registerOptions)
                End If
            End If
        Next

        'register All includes
        For Each kvp As KeyValuePair(Of String, IPageIncludeHandler) In _dicIncludeHandlers
            Dim includeName As String = getIncludeBoundObjectName(kvp.Value)
            If (e.ObjectName = includeName OrElse e.ObjectName.ToLower = includeName.ToLower) Then
                e.ObjectRepository.Register(getIncludeBoundObjectName(kvp.Value), kvp.Value, isAsync:=True, options:=registerOptions)
                e.ObjectRepository.Register(TypeName(kvp.Value), kvp.Value, isAsync:=True, options:=registerOptions)
                registered = True
            End If
        Next

        ' "_page" is one more name for the active handler, in addition to its bound name and type
        ' name.
        If e.ObjectName = "_page" AndAlso _activeHandler IsNot Nothing Then
            e.ObjectRepository.Register("_page", _activeHandler, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        If e.ObjectName = "_webUI" Then
            e.ObjectRepository.Register("_webUI", Me, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        If e.ObjectName = "_api" Then
            e.ObjectRepository.Register("_api", _api, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        If e.ObjectName = "_pageInternal" Then
            e.ObjectRepository.Register("_pageInternal", Proxy, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        If e.ObjectName = "include" Then
            e.ObjectRepository.Register("include", ProxyInclude, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        ' g_myApp answers to both "_myApp" and "myApp", and only when it exists.
        If e.ObjectName = "_myApp" AndAlso g_myApp IsNot Nothing Then
            e.ObjectRepository.Register("_myApp", g_myApp, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        If e.ObjectName = "myApp" AndAlso g_myApp IsNot Nothing Then
            e.ObjectRepository.Register("myApp", g_myApp, isAsync:=True, options:=registerOptions)
            registered = True
        End If

        ' The exposed dictionary is a fallback: the first key equal to the requested name,
        ' case-sensitively, is registered.
        If Not registered Then
            For Each kvp As KeyValuePair(Of String, Object) In _dicExposed
                If kvp.Key = e.ObjectName Then
                    e.ObjectRepository.Register(kvp.Key, kvp.Value, isAsync:=True, options:=registerOptions)
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

#Region "Subclass WndProc"
    ''' <summary>
    ''' Hooks messages of the subclassed browser window. A WM_PARENTNOTIFY whose WParam is 513
    ''' records a press and decides whether a drag may start. Button-up messages notify the page and
    ''' the app, and a left release ends any drag. Other messages may move the form while dragging
    ''' and then go to checkForSpecialProcessing.
    ''' </summary>
    Private Sub _subclass_CallBackProc(ByRef m As Message, ByRef cancel As Boolean) Handles _subclassBrowser.CallBackProc

        Dim primaryScreen As Screen = Screen.PrimaryScreen
        Dim yMult As Integer = 0

        Select Case m.Msg
            Case &H210   'WM_PARENTNOTIFY
                If _hostForm_CloseCompleted Then Exit Sub

                If m.WParam = New System.IntPtr(513) Then

                    DismissContextMenu()
                    ' LParam packs the client point: the low 16 bits are X and the bits above them
                    ' are Y.
                    Dim clientClick = New Point(m.LParam.ToInt32() And 65535, m.LParam.ToInt32() >> 16)
                    _mouseDownPoint = New Point(clientClick.X, clientClick.Y)

                    If _autoScaleUI Then
                        ' yMult is the height of the custom title strip in browser pixels. With
                        ' auto-scale it is scaled by the entry's zoom, for example 30 * 1.5 = 45;
                        ' otherwise by the DPI multiplier.
                        yMult = CInt(CDec(_customNonClientAreaHeight) * _compatibleResolutions(_currentRezIdx).zoom)
                    Else
                        yMult = CInt(_customNonClientAreaHeight * _gfx.dpiScaleMultiplier)
                    End If

                    _down = True

                    ' In cutscene, full-page or modal mode the whole strip drags except 4 px at
                    ' each edge. Otherwise 150 px on the left and 140 px on the right stay
                    ' clickable. Example: with yMult 45 and a client width of 1000, a press at
                    ' (200, 40) drags and one at (100, 40) does not.
                    If _cutsceneMode OrElse _fullPageMode OrElse _modalMode Then
                        If _mouseDownPoint.Y <= yMult AndAlso _mouseDownPoint.X > 4 Then
                            If _mouseDownPoint.X < _appForm.ClientSize.Width - 4 Then
                                _dragging = True
                            Else
                                _dragging = False
                            End If
                        Else
                            _dragging = False
                        End If
                    Else
                        If _mouseDownPoint.Y <= yMult AndAlso _mouseDownPoint.X > 150 Then
                            If _mouseDownPoint.X < _appForm.ClientSize.Width - 140 Then
                                _dragging = True
                            Else
                                _dragging = False
                            End If
                        Else
                            _dragging = False
                        End If
                    End If

                End If
                ' A press message stops here, so it neither moves the form nor reaches
                ' checkForSpecialProcessing.
                Exit Sub

            ' Skipped while the UI is disabled. The page gets the event at once, and the app
            ' callback runs on the UI thread.
            Case &H205   'WM_RBUTTONUP
                If _hostForm_CloseCompleted OrElse _uiDisabled Then Exit Sub
                Dim clientClick As Point = New Point(m.LParam.ToInt32 And 65535, m.LParam.ToInt32 >> 16)
                fireJSEvent("eui_os_mouse_context_menu", New EUIMouseEvent(clientClick.X, clientClick.Y))
                If g_myApp IsNot Nothing Then
                    runOnUIThread(Sub()
                                      g_myApp.OnRightClick(clientClick.X, clientClick.Y, Me)
                                  End Sub)
                End If
                Exit Sub

            Case &H202   ' WM_LBUTTONUP:
                If _hostForm_CloseCompleted Then Exit Sub

                Dim clientClick As Point = New Point(m.LParam.ToInt32 And 65535, m.LParam.ToInt32 >> 16)

                If g_myApp IsNot Nothing Then
                    runOnUIThread(Sub()
                                      g_myApp.OnLeftClick(clientClick.X, clientClick.Y, Me)
                                  End Sub)
                End If

                ' Resetting the press point and both flags stops mouse moves from dragging the
                ' form after release.
                _mouseDownPoint = New Point
                _down = False
                _dragging = False
                Exit Sub

            ' A VB Case does not fall through, so WM_RBUTTONDOWN leaves the Select and continues
            ' below, while WM_LBUTTONDBLCLK ends here.
            Case &H204   'WM_RBUTTONDOWN
            Case &H203   'WM_LBUTTONDBLCLK
                Exit Sub

        End Select

        If Not _hostForm_CloseCompleted Then
            If _customWindowChrome Then
                If _down Then
                    If _dragging Then
                        If m.Msg = &H200 Then   'WM_MOUSEMOVE
                            Dim currentPosition = New Point(m.LParam.ToInt32() And 65535, m.LParam.ToInt32() >> 16)
                            ' Masking with 65535 turns a negative X into a large value (-1 becomes
                            ' 65535), which this width test rejects. An empty press point also
                            ' means there is no drag to continue.
                            If currentPosition.X > SystemInformation.VirtualScreen.Width OrElse _mouseDownPoint.IsEmpty Then
                                Exit Sub
                            End If
                            ' The form follows the pointer, so the pressed point stays under it.
                            runOnUIThreadSync(Function()
                                                  ' The form moves by the pointer's offset from the
                                                  ' pressed point. Example: pressed at (300, 10) and
                                                  ' moved to (310, 15), the form shifts by 10 right
                                                  ' and 5 down.
                                                  _appForm.Location = New Point(_appForm.Left + currentPosition.X - _mouseDownPoint.X, _appForm.Top + currentPosition.Y - _mouseDownPoint.Y)
                                                  Return Nothing
                                              End Function)
                        End If
                    End If
                End If
            End If

            ' Every message that reaches this point, including mouse moves, is also checked for
            ' Ctrl and IME activation.
            checkForSpecialProcessing(m.Msg, m.WParam, m.LParam)
        End If
    End Sub

    ''' <summary>
    ''' Ctrl down and up are recognized only with these exact lParam values. Releasing Ctrl shows
    ''' any toast postponed while it was held. WM_IME_SETCONTEXT with these values tells the active
    ''' page handler and then g_myApp to deactivate (wParam 0) or activate (wParam 1). g_myApp is
    ''' told only when a page handler exists.
    ''' </summary>
    Private Sub checkForSpecialProcessing(msg As Integer, wParam As IntPtr, lParam As IntPtr)
        Select Case msg
            Case &H100 'WM_KEYDOWN
                If wParam = New IntPtr(Keys.ControlKey) AndAlso lParam = New IntPtr(1900545) Then
                    _ctrlKeyDown = True
                End If
            Case &H101 'WM_KEYUP
                If wParam = New IntPtr(Keys.ControlKey) Then
                    If lParam = New IntPtr(3223126017L) Then
                        _ctrlKeyDown = False
                        If _rezChanged Then
                            showRezToast(_compatibleResolutions(_currentRezIdx))
                            _rezChanged = False
                        End If
                    End If
                End If
            Case &H281 'WM_IME_SETCONTEXT
                If wParam = New IntPtr(0) AndAlso lParam = New IntPtr(3221225487L) Then
                    If _activeHandler IsNot Nothing Then
                        ' A plain IPageHandler has no OnDeActivate or OnActivate.
                        TryCast(_activeHandler, BasePageHandler)?.OnDeActivate(Me)
                        If g_myApp IsNot Nothing Then
                            g_myApp.OnDeActivate(Me)
                        End If
                    End If
                ElseIf wParam = New IntPtr(1) AndAlso lParam = New IntPtr(3221225487L) Then
                    If _activeHandler IsNot Nothing Then
                        TryCast(_activeHandler, BasePageHandler)?.OnActivate(Me, _q)
                        If g_myApp IsNot Nothing Then
                            g_myApp.OnActivate(Me, _q)
                        End If
                    End If
                End If
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' The strip the form uses as its context menu, where AddContextMenuItem places items.
    ''' </summary>
    Public ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip
        Get
            Return _appForm.ContextMenuStrip1
        End Get
    End Property

    ''' <summary>
    ''' _deferPending holds a tick count, and 0 means nothing is pending. It reads as pending for
    ''' 2000 ms, then resets itself. Example: set at 10000, at 11500 it returns True; at 12100 it
    ''' clears the field and returns False.
    ''' </summary>
    Private Function deferPending() As Boolean
        If _deferPending = 0 Then
            Return False
        Else
            If Environment.TickCount - _deferPending > 2000 Then
                _deferPending = 0
                Return False
            Else
                Return True
            End If
        End If
    End Function




    ''' <summary>
    ''' Picks the screen under the form's top-left corner and centers the form in that screen's
    ''' working-area size, offset from the screen's own origin. Example: a screen at X 1920 with a
    ''' working width of 1920 and a form 1280 wide gives X = 1920 + 320 = 2240. "/" yields a Double,
    ''' and CInt rounds half to even.
    ''' </summary>
    Private Sub CenterForm(frm As Form)
        'Center the form on the current screen
        'must do this or browser will jump back to primary screen
        If _hostForm_Closing_Flag Then
            Exit Sub
        End If
        Dim s = Screen.FromPoint(New Point(_appForm.Left, _appForm.Top))

        Dim screenLeft = s.Bounds.X
        Dim newFormX = screenLeft + (s.WorkingArea.Width - frm.Width) / 2
        Dim newFormY = s.Bounds.Y + (s.WorkingArea.Height - frm.Height) / 2

        frm.Location = New Point(CInt(newFormX), CInt(newFormY))

    End Sub
    ''' <summary>
    ''' Same centering as CenterForm, but on the screen that contains the given point rather than
    ''' the form's current corner.
    ''' </summary>
    Private Sub CenterFormXY(frm As Form, xIn As Integer, yIn As Integer)
        If _hostForm_Closing_Flag Then Exit Sub
        'Center the form on the current screen
        Dim s = Screen.FromPoint(New Point(xIn, yIn))

        Dim screenLeft = s.Bounds.X
        Dim newFormX = screenLeft + (s.WorkingArea.Width - frm.Width) / 2
        Dim newFormY = s.Bounds.Y + (s.WorkingArea.Height - frm.Height) / 2

        frm.Location = New Point(CInt(newFormX), CInt(newFormY))

    End Sub
    ''' <summary>
    ''' Places the browser in the middle of the primary display's physical bounds, using integer
    ''' halving. Example: 2560x1440 with a 1920x1080 entry gives (320, 180). The wait page then
    ''' copies the browser's place and size.
    ''' </summary>
    Private Sub CenterBrowser(newRez As AuResolution)

        Dim s = Screen.FromPoint(New Point(_appForm.Left, _appForm.Top))

        'Center the form on the current screen
        'must do this or browser will jump back to primary screen
        If _hostForm_Closing_Flag Then Exit Sub
        Dim newFormX As Integer = 0 + (_gfx.PrimaryDisplay.physical.bounds.w - newRez.w) \ 2
        Dim newFormY As Integer = 0 + (_gfx.PrimaryDisplay.physical.bounds.h - newRez.h) \ 2
        _browser.Location = New Point(newFormX, newFormY)

        If _autoScaleUI Then
            If _showWaitPage Then
                _browserWait.Location = _browser.Location
                _browserWait.Width = _browser.Width
                _browserWait.Height = _browser.Height
            End If
        End If

    End Sub
    ''' <summary>
    ''' Shows a jQuery toast on the page. mustClickToDismiss sets displayTime 0 with a close icon,
    ''' so the toast stays until it is clicked. The eui-exit-full-screen class and the color become
    ''' part of the toast markup.
    ''' </summary>
    Public Sub showToast(msg As String, Optional title As String = "", Optional pos As String = "top right", Optional mustClickToDismiss As Boolean = False, Optional progressBar As Boolean = False, Optional color As String = "black")
        ' msg is placed inside single quotes in the script, so both quote kinds are
        ' backslash-escaped first.
        msg = msg.Replace("'", "\'")
        msg = msg.Replace("""", "\""")
        ' Fomantic takes 'top' or 'bottom' for a progress bar; anything else shows none.
        Dim showProgress As String = If(progressBar, "bottom", "")

        If Not mustClickToDismiss Then
            executeJavaScript($"$('body').toast({{showProgress: '{showProgress}', title: '{title}', position: '{pos}', message: '{msg}', class: 'eui-exit-full-screen', className: {{toast: 'ui {color} message'}}  }});")
        Else
            executeJavaScript($"$('body').toast({{displayTime: 0, closeIcon: true, showProgress: '{showProgress}', title: '{title}', position: '{pos}', message: '{msg}', class: 'eui-exit-full-screen', className: {{toast: 'ui {color} message'}}  }});")
        End If

    End Sub
    ''' <summary>
    ''' addClass and removeClass run the script at once through the browser's async execution and
    ''' return it as well.
    ''' </summary>
    Public Function addClass(selector As String, className As String) As String
        Dim s As String = $"jQuery(""{selector}"").addClass(""{className}"");"
        _browser.ExecuteScriptAsync(s)
        Return s
    End Function
    Public Function removeClass(selector As String, className As String) As String
        Dim s As String = $"jQuery(""{selector}"").removeClass(""{className}"");"
        _browser.ExecuteScriptAsync(s)
        Return s
    End Function
    Public Sub clickElement(selector As String)
        Dim s As String = $"jQuery(""{selector}"").trigger('click');"
        executeJavaScript(s)
    End Sub
    ''' <summary>
    ''' Calls the page's own _e.setActiveTab helper, with both arguments quoted as strings.
    ''' </summary>
    Public Sub setActiveTab(selector As String, tab As String)
        executeJavaScript($"_e.setActiveTab('{selector}', '{tab}')")
    End Sub
    ''' <summary>
    ''' A top of 0 builds and runs nothing and returns "". The script sets the scroll and, if the
    ''' element still reads 0 (content not laid out yet), requests another frame for _rafInternal,
    ''' which executeCodeAfterRender defines. Example: top 250 is retried each frame until scrollTop
    ''' reads non-zero.
    ''' </summary>
    Public Function setScrollTop(selector As String, top As Integer, Optional exec As Boolean = True) As String
        If top = 0 Then Return ""
        Dim s As String = $"jQuery(""{selector}"").scrollTop({top});"
        s = $"{s}if (parseInt($('{selector}').scrollTop()) === 0) {{ window.requestAnimationFrame(_rafInternal) }};"
        If exec Then
            executeCodeAfterRender(s)
            messagePump()
        End If
        Return s
    End Function
    Public Function attr(selector As String, attrName As String, value As String) As String
        Return setAttr(selector, attrName, value)
    End Function
    ''' <summary>
    ''' Unlike the other helpers, there is no exec flag: the script always runs before it is
    ''' returned.
    ''' </summary>
    Public Function setAttr(selector As String, attr As String, value As String) As String
        Dim s As String = $"jQuery(""{selector}"").attr(""{attr}"",""{value}"");"
        _browser.ExecuteScriptAsync(s)

        messagePump()
        Return s
    End Function
    Public Function hideElement(selector As String, Optional exec As Boolean = True) As String
        Dim s As String = $"jQuery(""{selector}"").hide();"
        If exec Then
            _browser.ExecuteScriptAsync(s)
            messagePump()
        End If
        Return s
    End Function
    Public Function showElement(selector As String, Optional exec As Boolean = True) As String
        Dim s As String = $"jQuery(""{selector}"").show();"
        If exec Then
            _browser.ExecuteScriptAsync(s)
            messagePump()
        End If
        Return s
    End Function
    ''' <summary>
    ''' Puts the code inside a top-level function _rafInternal, which hands a callback to the page's
    ''' _e.exec. That callback runs the code in a requestAnimationFrame, so it runs after the next
    ''' render. Being top-level, _rafInternal can be called again by the code itself, as
    ''' setScrollTop's script does.
    ''' </summary>
    Public Sub executeCodeAfterRender(code As String)
        Dim con As String = "
                        function _rafInternal() {
                            _e.exec(function() {
                                window.requestAnimationFrame(function() {
                                ||CODE||
                                });
                            }, 1)
                         }
                         _rafInternal();
        "
        con = con.Replace("||CODE||", code)
        executeJavaScript(con)
    End Sub
    ''' <summary>
    ''' Finds the "class" entry and compares case-insensitively, either with each space-separated
    ''' name or with the whole value. Example: "ui Red button" matches "red". The first "class" key
    ''' decides the result, and a missing one gives False.
    ''' </summary>
    Public Function hasClassAttribute(attrs As Dictionary(Of String, Object), classSearch As String) As Boolean
        If attrs IsNot Nothing AndAlso attrs.Count > 0 Then
            For Each kvp As KeyValuePair(Of String, Object) In attrs
                If kvp.Key = "class" Then
                    If kvp.Value.ToString().Contains(" ") Then
                        Dim splitList As String() = kvp.Value.ToString().Split(New Char() {" "c})
                        For Each entry As String In splitList
                            If entry.ToLower = classSearch.ToLower Then
                                Return True
                            End If
                        Next
                        Return False
                    ElseIf kvp.Value.ToString.Length > 0 AndAlso kvp.Value.ToString.ToLower = classSearch.ToLower Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        End If
        Return False
    End Function
    Public Sub tweenCompleteCallback(uuid As String)
        DOMAnimation.tweenCompleteCallback(uuid)
    End Sub
    Public Sub setElementPositionAbsolute(selector As String, pos As ElementPos)
        DOMAnimation.setElementPositionAbsolute(selector, pos)
    End Sub
    ''' <summary>
    ''' Returns the script without running it when exec is False or the browser is not initialized
    ''' yet. Example: "10px !important" becomes setProperty(attr, "10px", "important") on each
    ''' matched element.
    ''' </summary>
    Public Function css(selector As String, attr As String, value As String, Optional exec As Boolean = True) As String
        Dim s As String = $"jQuery(""{selector}"").css(""{attr}"",""{value}"");"
        ' jQuery's css drops a value marked !important, so such a value is set with its priority.
        If value.EndsWith("!important") Then s = $"jQuery(""{selector}"").each((i, e) => e.style.setProperty(""{attr}"", ""{value.Replace("!important", "").Trim()}"", ""important""));"
        If exec AndAlso _browserInitialized Then
            executeJavaScript(s)
            messagePump()
        End If
        Return s
    End Function
    Public Function cssSetNumericProp(selector As String, attr As String, value As Integer, Optional exec As Boolean = True) As String

        ' The value is not quoted, so jQuery gets a number and adds its default unit for
        ' properties that need one.
        Dim s As String = $"jQuery(""{selector}"").css(""{attr}"",{value});"
        If exec AndAlso _browserInitialized Then
            executeJavaScript(s)
            messagePump()
        End If
        Return s

    End Function

    Public Function cssNot(selector As String, notSel As String, attr As String, value As String, Optional exec As Boolean = True) As String
        Dim s As String = $"jQuery(""{selector}"").not(""{notSel}"").css(""{attr}"",""{value}"");"
        If exec AndAlso _browserInitialized Then
            _browser.ExecuteScriptAsync(s)
            messagePump()
        End If
        Return s
    End Function
    ''' <summary>
    ''' Each rule gets its own sty-&lt;guid&gt; class. The same style is appended into existing
    ''' style elements and also prepended to body. The returned class lets a caller remove the rule
    ''' later with removeElement.
    ''' </summary>
    Public Function addCSSRule(selector As String, attr As String, value As String, Optional important As Boolean = True) As String
        Dim styleClass As String = $"sty-{Guid.NewGuid.ToString()}"
        Dim s As String = $"$('style').append(""<style class='{styleClass}'>{selector} {{ {attr}: {value} {IIf(important, "!important", "")} }}</style>"");"
        s = $"{s}$('body').prepend(""<style class='{styleClass}'>{selector} {{ {attr}: {value} {IIf(important, "!important", "")} }}</style>"");"
        executeJavaScript(s)
        Return styleClass
    End Function
    Public Sub removeElement(selector As String)
        Dim s As String = $"$('{selector}').remove();"
        executeJavaScript(s)
    End Sub
    Public Function setInputText(selector As String, content As String, Optional exec As Boolean = True) As String
        ' Double quotes become single quotes and CRLF a space so the text fits the double-quoted
        ' script; the rest is escaped for it, and content must not be Nothing.
        If content.Contains(Chr(34)) Then
            content = content.Replace(Chr(34), "'")
        End If
        If content.Contains(vbCrLf) Then
            content = content.Replace(vbCrLf, " ")
        End If
        content = HttpUtility.JavaScriptStringEncode(content)

        Dim s As String = $"jQuery(""{selector}"").val(""{content}"");"
        If exec Then
            ' Failures while running the script are swallowed, so the built script is still
            ' returned.
            Try
                _browser.ExecuteScriptAsync(s)
                messagePump()
            Catch ex As Exception

            End Try
        End If
        Return s
    End Function
    ''' <summary>
    ''' An empty display value removes the inline display, so the stylesheet's value applies again.
    ''' "none" hides the element.
    ''' </summary>
    Public Sub setVisible(selector As String, vis As Boolean)
        If vis Then
            css(selector, "display", "", True)
        Else
            css(selector, "display", "none", True)
        End If
    End Sub
End Class
