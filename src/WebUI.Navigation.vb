' Hosts navigation and page scripting for a WinForms window built on a CefSharp browser. Scripts
' for the main browser go through executeJavaScript, which queues them while the main frame cannot
' run JavaScript and flushes the queue on the next ready call; html() can gather jQuery updates
' per selector into a batch that runs as one script. OnBeforeBrowse drives each page change: it
' parses query-string flags, reads markup settings, asks the master and active handlers whether
' they may close, records history, then closes handlers and unregisters their bound objects on the
' UI thread. OnContextCreated later binds and notifies the new page's handlers, while form events
' apply the same close checks to the window.
Option Explicit On
Imports CefSharp
Imports System.Text
Imports System.Web
Imports System.Diagnostics
Imports System.IO
Imports System.Media
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports Newtonsoft
Imports System.Threading.Tasks

Partial Public Class WebUI
    Implements CefSharp.IRenderProcessMessageHandler,
                         CefSharp.IContextMenuHandler,
                         CefSharp.IRequestHandler,
                         CefSharp.IDisplayHandler,
                         CefSharp.IDownloadHandler
#Region "HTML"
    ''' <summary>
    ''' Builds a jQuery html or append statement for the selector, runs it on the main browser at
    ''' once, and returns the script text. Content `say "hi"` reaches the page as say 'hi'. The
    ''' selector goes into the script unescaped inside double quotes, so it has to be a plain
    ''' selector without double quotes.
    ''' </summary>
    Public Function setHTML(selector As String, content As String, Optional append As Boolean = False) As String

        If content.Contains("""") Then
            ' As in the batch path: double quotes become single quotes inside the double-quoted
            ' script string.
            content = content.Replace("""", "'")
        End If

        ' CRLF pairs are removed here with nothing put in their place, so "a" CRLF "b" becomes
        ' "ab". A lone LF survives and is escaped by the next step. The batch builder turns CRLF
        ' into a space instead.
        If content.Contains(vbCrLf) Then
            content = content.Replace(vbCrLf, "")
        End If
        ' The rest is escaped for the script string, so backslashes and line feeds arrive as given.
        content = HttpUtility.JavaScriptStringEncode(content)

        Dim js As String
        If append = False Then
            js = String.Format("jQuery(""{0}"").html(""{1}"");", selector, content)
        Else
            js = String.Format("jQuery(""{0}"").append(""{1}"");", selector, content)
        End If

        ' Script errors thrown by the call are swallowed, and the script text is still returned.
        Try
            _browser.ExecuteScriptAsync(js)
        Catch ex As Exception

        End Try
        Return js
    End Function
    ''' <summary>
    ''' Makes the same conversion as setHTML but only returns the statement, for html() to store in
    ''' a batch. Here CRLF becomes a single space, so "a" CRLF "b" becomes "a b".
    ''' </summary>
    Private Function setHTMLBatchInternal(selector As String, content As String, Optional append As Boolean = False) As String
        If content.Contains("""") Then
            content = content.Replace("""", "'")
        End If

        If content.Contains(vbCrLf) Then
            content = content.Replace(vbCrLf, " ")
        End If
        ' The rest is escaped for the script string, as in setHTML.
        content = HttpUtility.JavaScriptStringEncode(content)

        Dim js As String
        If append = False Then
            js = String.Format("jQuery(""{0}"").html(""{1}"");", selector, content)
        Else
            js = String.Format("jQuery(""{0}"").append(""{1}"");", selector, content)
        End If

        Return js
    End Function


    ''' <summary>
    ''' Outside a batch the statement runs at once. Inside a batch it is appended to that selector's
    ''' builder with an extra ";", so several calls on one selector run in call order when the batch
    ''' ends. A later html() on the same selector replaces the earlier content in the page, and an
    ''' append adds to it.
    ''' </summary>
    Sub html(selector As String, content As String, Optional append As Boolean = False)

        If Not _inBatch Then
            setHTML(selector, content, append)
        Else
            ' Keys are the exact selector strings, so "#a" and " #a" collect in separate builders.
            If Not _dicBatch.ContainsKey(selector) Then
                _dicBatch.Add(selector, New StringBuilder)
            End If

            Dim jsr = setHTMLBatchInternal(selector, content, append)
            _dicBatch(selector).Append(String.Format("{0};", jsr))

        End If
    End Sub

    ''' <summary>
    ''' resetHTMLBatch sets _inBatch to False, so it has to run before the flag is raised here.
    ''' Statements left from an unfinished earlier batch are discarded, not run.
    ''' </summary>
    Sub html_StartBatch()
        resetHTMLBatch()
        _inBatch = True
        _dicBatch.Clear()
        _dicBatch = Nothing
        _dicBatch = New Dictionary(Of String, StringBuilder)
    End Sub

    ''' <summary>
    ''' Joins every selector's statements, one line per selector, into a single script. This makes
    ''' the whole batch reach the page in one call.
    ''' </summary>
    Sub html_EndBatch()
        Dim jsFinal As New StringBuilder

        For Each kvp In _dicBatch
            If Not kvp.Value Is Nothing Then

                jsFinal.AppendLine(String.Format("{0};", kvp.Value.ToString))

            End If
        Next

        ' Going through executeJavaScript means the combined script is queued, not lost, while the
        ' main frame cannot run JavaScript yet.
        executeJavaScript(jsFinal.ToString)
        resetHTMLBatch()
    End Sub

    ''' <summary>
    ''' Drops the queued statements without running them and leaves batch mode.
    ''' </summary>
    Sub html_ClearBatch()
        resetHTMLBatch()
    End Sub

    ''' <summary>
    ''' Gives the batch a fresh dictionary and ends batch mode. _dicBatch must already exist,
    ''' because Clear is called on it first.
    ''' </summary>
    Private Sub resetHTMLBatch()
        _dicBatch.Clear()
        _dicBatch = Nothing
        _dicBatch = New Dictionary(Of String, StringBuilder)
        _inBatch = False
    End Sub
#End Region
    ''' <summary>
    ''' Blocks the calling thread until the evaluation task completes. It returns the script's value
    ''' on success and Nothing on failure, so a script that returns null and one that fails look the
    ''' same to the caller.
    ''' </summary>
    Function evaluateJavaScriptSync(js As String) As Object

        Dim T As Task(Of JavascriptResponse) = _browser.EvaluateScriptAsync(js)
        T.Wait()
        Dim response As JavascriptResponse = T.Result

        Return If(response.Success, response.Result, Nothing)

    End Function
    ''' <summary>
    ''' In modal mode both back buttons are hidden and navigation back is off. Otherwise the buttons
    ''' are enabled when history has entries or forceEnabled is set; history count 0 without force
    ''' gives them the "disabled" class. forceEnabled enables them visually but leaves
    ''' _btnBackEnabled unchanged.
    ''' </summary>
    Private Sub updateBackButton(Optional forceEnabled As Boolean = False)
        If _modalMode Then
            hideElement(_btnBackSelector, True)
            hideElement(_btnBackSelectorUser, True)
            _btnBackEnabled = False
        Else
            ' An empty _btnBackSelector with forceEnabled False leaves both buttons untouched.
            If _btnBackSelector.Length > 0 OrElse forceEnabled Then
                If _history.Count > 0 OrElse forceEnabled Then
                    removeClass(_btnBackSelector, "disabled")
                    removeClass(_btnBackSelectorUser, "disabled")
                    If Not forceEnabled Then
                        _btnBackEnabled = True
                    End If

                    ' Each click on either button calls goBack on the page's _api object.
                    Dim js As String =
"() => {
                                                    _api.goBack();
                                                    }"
                    executeJavaScript(String.Format("$(document).on('click', '{0}', {1})", _btnBackSelector, js))
                    executeJavaScript(String.Format("$(document).on('click', '{0}', {1})", _btnBackSelectorUser, js))
                Else
                    addClass(_btnBackSelector, "disabled")
                    addClass(_btnBackSelectorUser, "disabled")
                    _btnBackEnabled = False
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Runs only when the browser control has a handle and its main frame can run JavaScript. Close
    ''' and minimize are always shown, and every selector has a "-user" twin that gets the same
    ''' style. A maximized window hides the scale and fullscreen buttons and shows restore only when
    ''' restore is allowed. A normal window hides restore and shows fullscreen when canMaximize
    ''' allows it.
    ''' </summary>
    Friend Sub updateTitleBarIcons()

        If _browser.IsHandleCreated Then
            If _browser.CanExecuteJavascriptInMainFrame Then
                css(_closeButtonSelector, "display", "block", True)
                css(_closeButtonSelector & "-user", "display", "block", True)

                css(_minimizeButtonSelector, "display", "block", True)
                css(_minimizeButtonSelector & "-user", "display", "block", True)
                If _appForm.WindowState = FormWindowState.Maximized Then
                    css(".eui-win-scale", "display", "none", True)
                    css(_fullScreenButtonSelector, "display", "none", True)
                    css(_fullScreenButtonSelector & "-user", "display", "none", True)
                    If Not _allowRestore Then
                        css(_restoreWindowButtonSelector, "display", "none", True)
                        css(_restoreWindowButtonSelector & "-user", "display", "none", True)
                    Else
                        css(_restoreWindowButtonSelector, "display", "block", True)
                        css(_restoreWindowButtonSelector & "-user", "display", "block", True)
                        removeClass(_restoreWindowButtonSelector, "active")
                    End If
                Else
                    css(_restoreWindowButtonSelector, "display", "none", True)
                    css(_restoreWindowButtonSelector & "-user", "display", "none", True)
                    If canMaximize() Then
                        css(_fullScreenButtonSelector, "display", "block", True)
                        css(_fullScreenButtonSelector & "-user", "display", "block", True)
                    Else
                        css(_fullScreenButtonSelector, "display", "none", True)
                        css(_fullScreenButtonSelector & "-user", "display", "none", True)
                    End If

                End If
                ' The shrink buttons are decided on the UI thread because this reads the form
                ' width. They are hidden when auto-scale is off or the form is no wider than the
                ' smallest usable resolution. With that width at 1280, a 1280-wide form hides them
                ' and a 1400-wide form shows them.
                runOnUIThread(
                    Sub()
                        If Not _autoScaleUI OrElse _appForm.Width <= getSmallestAutoScaleRez.w Then
                            css(".eui-win-shrink", "display", "none", True)
                            css(".eui-win-shrink-user", "display", "none", True)
                        Else
                            css(".eui-win-shrink", "display", "block", True)
                            css(".eui-win-shrink-user", "display", "block", True)
                        End If

                    End Sub)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the first entry in list order that is not flagged maximized, and Nothing when every
    ''' entry is maximized.
    ''' </summary>
    Private Function getLargestNonMaximzedAutoScaleRez() As AuResolution
        For Each rez In _compatibleResolutions
            If Not rez.maximized Then
                Return rez
            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the whole list and keeps the index of the last entry that is both in use and not
    ''' maximized. For [A in use, B in use, C maximized] it returns B, at index 1. When no entry
    ''' qualifies, index 0 is returned whatever its flags, and an empty list makes the indexing
    ''' throw.
    ''' </summary>
    Private Function getSmallestAutoScaleRez() As AuResolution
        Dim smallestIdx As Integer = 0
        Dim idx As Integer = 0
        For Each rez In _compatibleResolutions
            If rez.use Then
                If Not rez.maximized Then
                    smallestIdx = idx
                End If
            End If

            idx += 1
        Next


        Return _compatibleResolutions(smallestIdx)

    End Function
    ''' <summary>
    ''' Returns True unconditionally, so the fullscreen button shows whenever the window is not
    ''' maximized.
    ''' </summary>
    Private Function canMaximize() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' True only when restore is allowed and the UI is not disabled.
    ''' </summary>
    Private Function canRestore() As Boolean

        If Not _allowRestore OrElse _uiDisabled Then Return False
        Return _allowRestore

    End Function

    ''' <summary>
    ''' Sends the script to the wait-page browser without waiting. When that browser is missing or
    ''' not ready, the script is dropped rather than queued as in executeJavaScript.
    ''' </summary>
    Public Sub executeJavaScriptWaitBrowser(script As String)

        If Not _browserWait Is Nothing Then
            If _browserWait.CanExecuteJavascriptInMainFrame Then
                _browserWait.ExecuteScriptAsync(script)
            End If
        End If
    End Sub
    ''' <summary>
    ''' While the main frame cannot run JavaScript, the script is kept in _pendingJSCode. The next
    ''' call made once the frame is ready first replays the queue in order and then runs its own
    ''' script. For example, two calls before readiness and one after give three scripts in call
    ''' order. Replayed scripts run regardless of _browserInitialized, but the current one needs it.
    ''' </summary>
    Public Sub executeJavaScript(script As String)
        If _browser.CanExecuteJavascriptInMainFrame Then
            Try
                If _pendingJSCode.Count > 0 Then

                    For Each sjs In _pendingJSCode
                        _browser.ExecuteScriptAsync(sjs)
                    Next
                    _pendingJSCode.Clear()
                End If

                If _browserInitialized Then

                    _browser.ExecuteScriptAsync(script)
                End If
            Catch ex As Exception

            End Try

        Else
            _pendingJSCode.Add(script)
        End If
    End Sub
    ''' <summary>
    ''' Runs the script on the scraper browser, gated by the same _browserInitialized flag. A script
    ''' sent while that browser is not ready is dropped, with no queue.
    ''' </summary>
    Public Sub ScraperExecuteJavaScript(script As String)
        If BrowserScrape.CanExecuteJavascriptInMainFrame Then
            Try
                If _browserInitialized Then

                    BrowserScrape.ExecuteScriptAsync(script)
                End If
            Catch ex As Exception

            End Try

        End If

    End Sub
    ''' <summary>
    ''' CefSharp calls this when a JavaScript context is created. Global flags are set first. Then
    ''' old objects are unbound, the active page is bound, and the master page and active handler
    ''' are notified. Every include handler is notified, includes and modals are bound, and
    ''' JavascriptContextCreated is raised last.
    ''' </summary>
    Public Sub OnContextCreated(browserControl As IWebBrowser, browser As IBrowser, frame As IFrame) Implements IRenderProcessMessageHandler.OnContextCreated

        ' _euidebug starts false and becomes true only when a debugger is attached; AU_DEBUG
        ' follows the same test.
        executeJavaScript("window._euidebug = false;")

        If System.Diagnostics.Debugger.IsAttached Then
            executeJavaScript("window._euidebug = true;")
            executeJavaScript("window.AU_DEBUG = true;")
        Else
            executeJavaScript("window.AU_DEBUG = false;")
        End If

        ' AU_FOMANTIC is true only when a Fomantic version is chosen and the UI framework is not
        ' turned off.
        If _fomanticUIVersion <> FomanticUIVersions.fui_NO_FomanticUI AndAlso Not _noUIFramework Then
            executeJavaScript("window.AU_FOMANTIC = true;")
        Else
            executeJavaScript("window.AU_FOMANTIC = false;")
        End If

        unbindPrevObjects()

        ' With no active handler, no page binding or page notification happens, but include
        ' handlers below are still notified.
        If Me._activeHandler IsNot Nothing Then
            bindCurrentActiveHandler()
            If hasMasterPage AndAlso Not masterPageHandler Is Nothing Then
                masterPageHandler.JavaScriptContextCreated(Me)
            End If

            Me._activeHandler.JavaScriptContextCreated(Me)


        End If

        'bind includes
        For Each kvp In _dicIncludeHandlers

            ' The cast routes the call through BaseIncludeHandler's own member instead of the
            ' interface member, which matters when the two are different methods.
            If TypeOf kvp.Value Is BaseIncludeHandler Then
                CType(kvp.Value, BaseIncludeHandler).JavaScriptContextCreated(Me)

            Else
                kvp.Value.JavaScriptContextCreated(Me)


            End If
        Next

        bindIncludeHandlers()
        bindModalHandlers()

        RaiseEvent JavascriptContextCreated()

    End Sub

    ''' <summary>
    ''' The bound name is an underscore plus the runtime type name, so an include of class Foo
    ''' appears as "_Foo". Two includes of one type therefore share a name.
    ''' </summary>
    Private Function getIncludeBoundObjectName(inc As IPageIncludeHandler) As String
        Return String.Format("_{0}", TypeName(inc))
    End Function

    ''' <summary>
    ''' Uses the same naming rule as includes, "_" plus the modal's type name.
    ''' </summary>
    Private Function getModalBoundObjectName(inc As IPageModal) As String
        Return String.Format("_{0}", TypeName(inc))
    End Function

    ''' <summary>
    ''' Released contexts, focus changes and uncaught page exceptions take no action; these members
    ''' exist to satisfy IRenderProcessMessageHandler.
    ''' </summary>
    Public Sub OnContextReleased(browserControl As IWebBrowser, browser As IBrowser, frame As IFrame) Implements IRenderProcessMessageHandler.OnContextReleased

    End Sub

    Public Sub OnFocusedNodeChanged(browserControl As IWebBrowser, browser As IBrowser, frame As IFrame, node As IDomNode) Implements IRenderProcessMessageHandler.OnFocusedNodeChanged

    End Sub

    Public Sub OnUncaughtException(browserControl As IWebBrowser, browser As IBrowser, frame As IFrame, exception As JavascriptException) Implements IRenderProcessMessageHandler.OnUncaughtException

    End Sub



    ''' <summary>
    ''' With no active page the answer is True. Otherwise, disabled navigation or a visible page
    ''' modal refuses without asking any handler. The master page is asked first, and the active
    ''' handler is asked only if the master did not cancel. The result is the inverse of the shared
    ''' cancel flag.
    ''' </summary>
    Public Function currentPageAllowedToCloseDown() As Boolean
        If Not Me._activeHandler Is Nothing Then
            Dim bCancel As Boolean = False
            If NAVDisabled Then Return False
            If _pageModalIsVisible Then Return False

            If hasMasterPage AndAlso Not masterPageHandler Is Nothing Then
                masterPageHandler.QueryUnload(Me, bCancel)
            End If

            If Not bCancel Then

                Me._activeHandler.QueryUnload(Me, bCancel)
            End If

            Return Not bCancel
        End If

        Return True
    End Function

    ''' <summary>
    ''' The fullscreen attribute hides the main menu and pulls the content to the top with
    ''' !important, so it overrides the stylesheet. The disable_nav attribute turns navigation off.
    ''' </summary>
    Private Sub applyPageAttributes()
        If page_attribute_fullscreen Then
            hideElement("#mnuMainContainer", True)
            css(".eui-main-content", "top", "0 !important")
        End If

        If page_attribute_disable_nav Then
            disableNAV()
        End If


    End Sub

    ''' <summary>
    ''' For CefSharp, returning True cancels this navigation and False lets it proceed. Every path
    ''' that returns False with a page loaded has already closed that page and unregistered its
    ''' objects.
    ''' </summary>
    Public Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean Implements IRequestHandler.OnBeforeBrowse

        ' Leave-page effects run only once a first page has loaded, so the initial navigation
        ' skips the timer stop, leave event, splash disposal and transition sound.
        If _firstLoadComplete Then
            _ctrlKeyDown = False
            DisableTimer()
            fireJSEvent("eui-before-leave-page", Nothing)
            HideWebView()

            If Not _browserSplash Is Nothing Then
                g_WebUI.runOnUIThread(
                    Sub()
                        _browserSplash.Dispose()
                        _browserSplash = Nothing

                    End Sub)

            End If
            If _playTransitionSound Then
                If _transitionSoundResourceName.StartsWith("dll://") Then
                    _audioInternal.playFromResource(_transitionSoundResourceName.Replace("dll://", ""), False)
                Else
                    Audio.playFromResource(_transitionSoundResourceName, False)

                End If

            End If

        End If

        ' Console messages collected for the outgoing page are dropped.
        _pendingConsoleMessages.Clear()

        _loadingBrandNewPage = True
        ' With no page to ask, the wait page goes up at once, before the splash loads over it.
        If Me._activeHandler Is Nothing Then doAboutToLeavePage()

        ' _addToHistory here still holds the previous navigation's value, since this URL is parsed
        ' below. The outgoing page persists its state only for a forward move to a different
        ' address that will be recorded; back and F5 arrivals skip it.
        If _addToHistory AndAlso Not _arrivedViaBackButton AndAlso Not _arrivedViaF5Refresh Then
            If _browser.Address <> request.Url AndAlso Not _activeHandler Is Nothing AndAlso TypeOf _activeHandler Is BasePageHandler Then

                executeJavaScript(String.Format("_e.persistPageStateInvoke('{0}')", CType(_activeHandler, BasePageHandler).instanceID))

            End If

        End If

        showDevToolsOnPageLoad = False

        ' The cutscene channel is stopped only when its stop-on-close flag is set. The flag then
        ' returns to its default True, and channel and sound are cleared for the next page.
        If _cutsceneAudioChannel <> 0 Then
            If _cutsceneStopAudioOnClose Then
                Audio.stop(_cutsceneAudioChannel)

            End If
            _cutsceneStopAudioOnClose = True

        End If

        _cutsceneSound = ""
        _cutsceneAudioChannel = 0

        ' The query string has to be parsed before the markup scan, which only turns on flags the
        ' query left off. Afterwards, history stays on only when both the query result and
        ' page_attribute_add_to_history allow it.
        parseQueryStringOnBeforeBrowse(request.Url)
        If Me._addToHistory Then
            Me._addToHistory = page_attribute_add_to_history
        End If

        If Not request.Url.StartsWith("asu://") Then
            checkForDeclarativeSettings(request.Url)
        End If

        Dim bQueryUnloadCancelled As Boolean = False
        _queryUnloadCancel = False
        If Not Me._activeHandler Is Nothing Then

            If Not currentPageAllowedToCloseDown() Then
                bQueryUnloadCancelled = True
            Else
                bQueryUnloadCancelled = False
                _queryUnloadCancel = False
            End If


            ' The veto cancels the navigation and leaves the current handler active.
            ' _queryUnloadCancel stays True so other code can see the refusal.
            If bQueryUnloadCancelled Then
                _queryUnloadCancel = True
                Return True
            Else
                ' The wait page goes up only once the page has agreed to close.
                doAboutToLeavePage()
                If Not _showWaitPage Then
                    executeJavaScript("_e.fadeOutPage()")
                End If

                executeJavaScript("_e.pageUnload()")


                ' The outgoing address and scroll position are pushed, plus the instance id and
                ' handler for a BasePageHandler, so going back can restore them. Any navigation
                ' that is not recorded restores the three flags to their defaults for the next
                ' one.
                If _addToHistory AndAlso Not _arrivedViaBackButton AndAlso Not _arrivedViaF5Refresh AndAlso _browser.Address <> request.Url Then

                    If TypeOf _activeHandler Is BasePageHandler Then
                        _history.Push(New HistoryElement(_browser.Address, _api.getscrollPos(), CType(_activeHandler, BasePageHandler).instanceID, CType(_activeHandler, BasePageHandler)))

                    Else
                        _history.Push(New HistoryElement(_browser.Address, _api.getscrollPos(), "", Nothing))

                    End If

                Else
                    _addToHistory = True
                    _arrivedViaBackButton = False
                    _arrivedViaF5Refresh = False

                End If

                ' Runs synchronously on the UI thread so close-down and unregistering finish
                ' before CEF continues. Master close-down comes first, then the active handler.
                ' Then come animation-loop stops, the modal dismiss event, include close-downs,
                ' pageState clearing and object unregistering, with the handler references cleared
                ' last.
                runOnUIThreadSync(Function()

                                      If hasMasterPage AndAlso Not masterPageHandler Is Nothing Then
                                          masterPageHandler.CloseDown(Me)

                                      End If

                                      Me._activeHandler.CloseDown(Me)

                                      If Not _activeHandlerBasePageHandler Is Nothing Then
                                          If _activeHandlerBasePageHandler.UseRequestAnimationFrameCallback(Me) Then
                                              executeJavaScript("cancelAnimationFrame(_e.rafRequest)")
                                          End If

                                          If _activeHandlerBasePageHandler.UseGameLoop30FPS(Me) Then
                                              executeJavaScript("_e.gameLoop30.stop()")

                                          End If

                                          If _activeHandlerBasePageHandler.UseGameLoop60FPS(Me) Then
                                              executeJavaScript("_e.gameLoop60.stop()")

                                          End If
                                      End If

                                      If _modalMode Then
                                          fireJSEvent("eui_modal_page_dismiss", Nothing)
                                      End If

                                      For Each kvp In _dicIncludeHandlers
                                          If TypeOf kvp.Value Is BaseIncludeHandler Then
                                              CType(kvp.Value, BaseIncludeHandler).CloseDown(Me)
                                          Else
                                              kvp.Value.CloseDown(Me)
                                          End If
                                      Next

                                      pageState = Nothing

                                      If Not _activeHandler Is Nothing Then

                                          ' The bound name is recorded in _dicUnbindJSObjects
                                          ' before unregistering. The same handler is unregistered
                                          ' under "_Type", its plain type name and "_page".
                                          If Not _dicUnbindJSObjects.ContainsKey(getActiveHandlerJSBoundObjectName()) Then
                                              _dicUnbindJSObjects.TryAdd(getActiveHandlerJSBoundObjectName, True)
                                          End If
                                          _browser.JavascriptObjectRepository.UnRegister(getActiveHandlerJSBoundObjectName)
                                          ' Its other names go too, so the next page binds its own handler.
                                          _browser.JavascriptObjectRepository.UnRegister(TypeName(_activeHandler))
                                          _browser.JavascriptObjectRepository.UnRegister("_page")

                                      End If

                                      For Each inc In _dicIncludeHandlers
                                          If Not _dicUnbindJSObjects.ContainsKey(getIncludeBoundObjectName(inc.Value)) Then
                                              _dicUnbindJSObjects.TryAdd(getIncludeBoundObjectName(inc.Value), True)
                                          End If
                                          _browser.JavascriptObjectRepository.UnRegister(getIncludeBoundObjectName(inc.Value))
                                          _browser.JavascriptObjectRepository.UnRegister(TypeName(inc.Value))
                                      Next
                                      ' Modal entries with no IPageModal are skipped.
                                      For Each modal In _dicPageModals.Values
                                          If modal.IPageModal Is Nothing Then Continue For
                                          _browser.JavascriptObjectRepository.UnRegister(getModalBoundObjectName(modal.IPageModal))
                                          _browser.JavascriptObjectRepository.UnRegister(TypeName(modal.IPageModal))
                                      Next

                                      ' Until the next page binds, the game loops, animation
                                      ' frames and close checks see no active page.
                                      _activeHandler = Nothing
                                      _activeHandlerBasePageHandler = Nothing
                                      Return Nothing

                                  End Function)

                Return False


            End If
        Else
            ' With no active page, the navigation always proceeds.
            Return False
        End If


    End Function

    ''' <summary>
    ''' Replays queued messages to the dev-tools console in arrival order, then empties the list.
    ''' </summary>
    Private Sub showPendingConsoleMessages()
        If _pendingConsoleMessages.Count > 0 Then
            For Each m In _pendingConsoleMessages

                devToolsConsoleMessage(m.msg, m.typ)
            Next


        End If

        _pendingConsoleMessages.Clear()

    End Sub

    ''' <summary>
    ''' With the wait page on, this acts only when both browsers can run JavaScript and auto-scale
    ''' is off. It refreshes the dimmer, pumps messages and recomputes the content height. Without
    ''' the wait page, it only recomputes the height.
    ''' </summary>
    Friend Sub handleResizeEnd()

        If _showWaitPage Then
            If Not _browserWait Is Nothing Then
                If _browserWait.CanExecuteJavascriptInMainFrame Then
                    If Not _browser Is Nothing Then

                        If _browser.CanExecuteJavascriptInMainFrame Then
                            If Not _autoScaleUI Then
                                If Not _browserWait Is Nothing Then
                                    _browserWait.ExecuteScriptAsync("updateDimmer()")

                                End If
                                messagePumpAll(1)
                                setMainContentHeightNoScale()

                                If _autoScaleUI Then
                                    If Not _browserWait Is Nothing Then
                                        _browserWait.Location = _browser.Location
                                        _browserWait.Width = _browser.Width
                                        _browserWait.Height = _browser.Height

                                    End If
                                End If


                            End If
                        End If
                    End If
                End If

            End If

        Else
            setMainContentHeightNoScale()
        End If

    End Sub
    ''' <summary>
    ''' Does nothing under auto-scale. Otherwise, on the UI thread, it docks the browser and sets
    ''' scrolling and bottom padding. It sizes .main-content to the window height minus
    ''' HEADER_HEIGHT; with a window 800 high and HEADER_HEIGHT 60, it gets 740px and 60px padding.
    ''' </summary>
    Friend Sub setMainContentHeightNoScale()

        If Not _autoScaleUI Then

            If Not _browser Is Nothing Then
                runOnUIThread(
                    Sub()
                        _browser.Dock = DockStyle.Fill
                        Me.css(".main-content", "overflow-y", "auto", True)
                        Me.css(".main-content", "overflow-x", "auto", True)

                        Me.css(".main-content", "padding-bottom", String.Format("{0}px", HEADER_HEIGHT), True)

                        Me.executeJavaScript($"var ht = $(window).height() - {HEADER_HEIGHT}; var htpx = ht + 'px'; $('.main-content').css('height', htpx)")

                    End Sub)
            End If

        End If

    End Sub
    ''' <summary>
    ''' _playGameLoopAnimation gates both game-loop callbacks but not RequestAnimationFrame.
    ''' </summary>
    Public Sub gameLoopAnimationStop()
        _playGameLoopAnimation = False

    End Sub

    Public Sub gameLoopAnimationStart()
        _playGameLoopAnimation = True


    End Sub
    ''' <summary>
    ''' When playing with a BasePageHandler active, the page's .NET callback runs first and the page
    ''' script then gets the same delta.
    ''' </summary>
    Public Sub gameLoop30(delta As Double)
        If _playGameLoopAnimation Then
            If Not _activeHandlerBasePageHandler Is Nothing Then
                _activeHandlerBasePageHandler.GameLoop30FPSCallback(Me, delta)
                Me.executeJavaScript(String.Format("_e.gameLoop30Update({0});", delta))
            End If

        End If

    End Sub

    Public Sub gameLoop60(delta As Double)
        If _playGameLoopAnimation Then
            If Not _activeHandlerBasePageHandler Is Nothing Then
                _activeHandlerBasePageHandler.GameLoop60FPSCallback(Me, delta)
                Me.executeJavaScript(String.Format("_e.gameLoop60Update({0});", delta))

            End If


        End If

    End Sub


    ''' <summary>
    ''' Delta is measured in milliseconds with Environment.TickCount between calls, not from
    ''' timeStamp. Ticks 1000 then 1016 give 16. The first call, while _prevRAFTicks is 0, uses 9.
    ''' </summary>
    Public Sub RequestAnimationFrame(timeStamp As Double)

        If Not _activeHandlerBasePageHandler Is Nothing Then
            Dim delta As Integer = 0
            If _prevRAFTicks <> 0 Then
                delta = Environment.TickCount - _prevRAFTicks

            Else
                delta = 9
            End If

            _prevRAFTicks = Environment.TickCount


            _activeHandlerBasePageHandler.RequestAnimationFrameCallback(Me, timeStamp, delta)

        End If
    End Sub


    ''' <summary>
    ''' Only with the wait page enabled: it shows the wait browser above the main one on the UI
    ''' thread and marks the main browser hidden. OnBeforeBrowse calls it at once when no page is
    ''' loaded, or after the page agrees to close.
    ''' </summary>
    Private Sub doAboutToLeavePage()
        If _showWaitPage Then
            g_WebUI.runOnUIThread(
            Sub()
                _browserWait.Visible = True
                _browserWait.BringToFront()

                _browserVisible = False

            End Sub)
        End If
    End Sub
    ''' <summary>
    ''' Returns "_" plus the active handler's type name, matching the names unregistered on leave,
    ''' or an empty string when there is no active handler.
    ''' </summary>
    Private Function getActiveHandlerJSBoundObjectName() As String
        If Not _activeHandler Is Nothing Then
            Return String.Format("_{0}", TypeName(_activeHandler))

        End If

        Return ""
    End Function

    ''' <summary>
    ''' Every navigation first resets the mode flags. The URL is lower-cased, so keys and values
    ''' ignore case. Values go through Val, so "1" and "1.0" switch a flag on, while "true" gives 0
    ''' and leaves it off.
    ''' </summary>
    Private Sub parseQueryStringOnBeforeBrowse(url As String)
        _modalMode = False
        _fullPageMode = False
        _disableUIOnLoad = False
        _uiDisabled = False
        _addToHistory = True
        Dim q As String = Utils.getQueryStringFromURL(url.ToLower)
        If q.Length > 0 Then
            _q = HttpUtility.ParseQueryString(q)
        Else
            _q = Nothing
        End If

        ' modal=1 selects modal mode, which excludes cutscene and fullscreen. A query of
        ' ?modal=1&fullscreen=1 ends up modal only.
        If _q?("modal")?.Length > 0 Then

            _modalMode = Val(_q("modal")) = 1
        Else
            _modalMode = False
            _uiDisabled = False
        End If


        _cutsceneCompleteURL = ""
        _cutsceneMode = False

        If Not _modalMode Then

            _uiDisabled = False

        Else
            _cutsceneMode = False
            _cutsceneCompleteURL = ""

        End If


        _fullPageMode = False
        If Not _modalMode AndAlso Not _cutsceneMode Then
            If _q?("fullscreen")?.Length > 0 Then
                _fullPageMode = Val(_q("fullscreen")) = 1
            Else
                _fullPageMode = False
            End If
        Else
            _fullPageMode = False
        End If

        If _fullPageMode Then
            _uiDisabled = False
        End If

        ' History defaults to on when the key is absent or empty; GoToPage's flag holds for this
        ' navigation only.
        If _q?("history")?.Length > 0 Then
            _addToHistory = _preserveHistory AndAlso Val(_q("history")) = 1
        Else
            _addToHistory = _preserveHistory
        End If
        _preserveHistory = True

        ' disable_ui=1 asks for the UI to be disabled once the page loads.
        If _q?("disable_ui")?.Length > 0 Then
            _disableUIOnLoad = Val(_q("disable_ui")) = 1
        Else
            _disableUIOnLoad = False
        End If
    End Sub

    ''' <summary>
    ''' Markup can only switch on fullscreen and disable-UI when the query left them off. A cutscene
    ''' comes from an eui-cutscene element anywhere, or else from a cutscene attribute on a root
    ''' template element. Either source forces fullscreen off.
    ''' </summary>
    Private Sub checkForDeclarativeSettings(url As String)
        Dim body As HtmlAgilityPack.HtmlNode = readPageResource(url)
        If Not body Is Nothing Then

            If Not body Is Nothing Then

                If Not _fullPageMode Then
                    If Not body.SelectSingleNode("//eui-fullscreen") Is Nothing Then
                        _fullPageMode = True
                    End If
                End If

                If Not _disableUIOnLoad Then

                    If Not body.SelectSingleNode("//eui-disableui") Is Nothing Then
                        _disableUIOnLoad = True
                    End If
                End If

                If Not _cutsceneMode Then
                    Dim nCutScene As HtmlAgilityPack.HtmlNode = body.SelectSingleNode("//eui-cutscene")
                    If Not nCutScene Is Nothing Then
                        _cutsceneMode = True

                        _cutsceneCompleteURL = nCutScene.GetAttributeValue("post-cutscene-page", "")
                        _cutsceneSound = nCutScene.GetAttributeValue("play-audio-file", "")

                        ' stop-audio-on-close is read as a Boolean and is True when the attribute
                        ' is absent.
                        _cutsceneStopAudioOnClose = nCutScene.GetAttributeValue("stop-audio-on-close", True)
                        _fullPageMode = False
                    Else
                        Dim templateNode As HtmlAgilityPack.HtmlNode = body.SelectSingleNode("/template")
                        If Not templateNode Is Nothing Then
                            ' A missing attribute gives "false". The string is converted to
                            ' Boolean, so "true" or "false" select the mode.
                            _cutsceneMode = templateNode.GetAttributeValue("cutscene", "false")
                            If _cutsceneMode Then
                                _cutsceneCompleteURL = templateNode.GetAttributeValue("post-cutscene-page", "")
                                _cutsceneSound = templateNode.GetAttributeValue("play-audio-file", "")
                                _cutsceneStopAudioOnClose = templateNode.GetAttributeValue("stop-audio-on-close", "true")
                                _fullPageMode = False
                            Else
                                _cutsceneCompleteURL = ""
                                _cutsceneSound = ""
                                _cutsceneStopAudioOnClose = True
                            End If
                        End If


                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returning False lets CEF open tab-disposition URLs in its usual way.
    ''' </summary>
    Public Function OnOpenUrlFromTab(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean) As Boolean Implements IRequestHandler.OnOpenUrlFromTab

        Return False

    End Function


    ''' <summary>
    ''' Returning False makes CEF cancel a request with a certificate error at once.
    ''' </summary>
    Public Function OnCertificateError(chromiumWebBrowser As IWebBrowser, browser As IBrowser, errorCode As CefErrorCode, requestUrl As String, sslInfo As ISslInfo, callback As IRequestCallback) As Boolean Implements IRequestHandler.OnCertificateError
        Return False

    End Function

    Public Sub OnPluginCrashed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, pluginPath As String) Implements IRequestHandler.OnPluginCrashed

    End Sub


    ''' <summary>
    ''' Returning False leaves client-certificate selection to CEF's default handling.
    ''' </summary>
    Public Function OnSelectClientCertificate(chromiumWebBrowser As IWebBrowser, browser As IBrowser, isProxy As Boolean, host As String, port As Integer, certificates As Global.System.Security.Cryptography.X509Certificates.X509Certificate2Collection, callback As ISelectClientCertificateCallback) As Boolean Implements IRequestHandler.OnSelectClientCertificate
        Return False
    End Function

    Public Sub OnRenderProcessTerminated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, status As CefTerminationStatus) Implements IRequestHandler.OnRenderProcessTerminated

    End Sub

    Public Function OnQuotaRequest(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, newSize As Long, callback As IRequestCallback) As Boolean Implements IRequestHandler.OnQuotaRequest
        ' False cancels the request at once; nothing here calls the callback to grant it later.
        Return False

    End Function

    Public Sub OnRenderViewReady(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements IRequestHandler.OnRenderViewReady

    End Sub

    ''' <summary>
    ''' _prevMax records whether the previous size change left the window maximized. Icons refresh
    ''' on every change while maximized and on the first change back to normal. Later normal resizes
    ''' do not refresh them.
    ''' </summary>
    Private Sub _hostForm_SizeChanged(sender As Object, e As EventArgs) Handles _appForm.SizeChanged

        If _appForm.WindowState = System.Windows.Forms.FormWindowState.Normal AndAlso _prevMax Then
            updateTitleBarIcons()

        End If

        If _appForm.WindowState = System.Windows.Forms.FormWindowState.Maximized Then
            _prevMax = True
            updateTitleBarIcons()
        Else
            _prevMax = False

        End If


        ' A visible scraper browser in debug mode fills the lower half of the form, so a form 900
        ' high puts it at top 450 with height 450.
        If Not BrowserScrape Is Nothing Then
            If BrowserScrape.Top >= 0 Then
                If _showDebugScraprPage Then
                    BrowserScrape.BringToFront()
                    BrowserScrape.Top = CInt(_appForm.Height / 2)
                    BrowserScrape.Left = 0
                    BrowserScrape.Height = CInt(_appForm.Height / 2)
                    BrowserScrape.Width = _appForm.Width

                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Timer1 is stopped first and stays stopped even when closing is refused. The close is vetoed
    ''' while a defer is pending, when the page refuses, or in disabled-UI or modal mode, with a
    ''' beep for the last two. Only a close that passes every check saves the position and sets the
    ''' flag. Exceptions are swallowed, leaving e.Cancel as already set.
    ''' </summary>
    Private Sub _hostForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles _appForm.Closing
        Try

            If _appForm.Timer1.Enabled Then
                _appForm.Timer1.Enabled = False

            End If
            If deferPending() Then
                e.Cancel = True
                Exit Sub
            End If


            If currentPageAllowedToCloseDown() = False Then
                Beep()
                e.Cancel = True
                Exit Sub
            End If


            If _uiDisabled OrElse _modalMode Then
                Beep()
                e.Cancel = True
                Exit Sub

            End If
            saveFormPosition()
            _hostForm_Closing_Flag = True

        Catch ex As Exception

        End Try

    End Sub

End Class
