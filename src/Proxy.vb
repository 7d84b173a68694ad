''' <summary>
''' Exposes host operations to page script and routes script calls to .NET page handlers. API mostly
''' forwards to g_WebUI, but it also keeps some state of its own: a scroll position, a key/value
''' store, a lazily seeded random generator, and the handler and state captured by goBack for the
''' page being returned to. goBack stashes that handler and state and sets load-end flags before it
''' changes window.location, and RestorePageState later hands the stashed handler to the new active
''' handler. Proxy.invoke turns a method name into a CallByName call on an include handler, the
''' master page handler or the active handler, then returns the result serialized as JSON.
''' ProxyInclude does the same for an include handler chosen by its dictionary key.
''' </summary>
Public Class API

    ''' <summary>
    ''' setScrollPos writes this value and getscrollPos reads it back; nothing else in this class
    ''' reads or writes it.
    ''' </summary>
    Dim _scrollPos As Integer = 0
    ''' <summary>
    ''' goBack sets this from its lastPageWasExternal argument and copies it into
    ''' g_WebUI._forceReloadOnNav, so the value only ever reflects the most recent goBack call.
    ''' </summary>
    Dim _forceReloadAfterNav As Boolean = False
    ''' <summary>
    ''' goBack sets this to the state persisted under the popped entry's instanceID, or to Nothing
    ''' when no state was stored for that entry.
    ''' </summary>
    Friend restoreThisPageState As Object = Nothing

    'These variables are set at the start and they will start null and _globalState will be an empty dictionary.  This
    'state variable/collection will only be set from javascript and can only be retrieved at the start of the next page.
    'You can set, retrieve then remove the state if you want.
    Private ReadOnly _globalState As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Stays Nothing until randomInit runs; randomRange and randomProb call randomInit themselves
    ''' on first use, and _randomInit records that this has happened.
    ''' </summary>
    Dim _random As MiscUtils.RandomGen = Nothing
    Dim _randomInit As Boolean = False

    ''' <summary>
    ''' Writes the log message only when a debugger is attached, so normal runs stay silent.
    ''' </summary>
    Sub init()
        If Utils.debuggerAttached() Then
            g_WebUI.devToolsConsoleMessage("_api initialized", ConsoleMsg.eui_Log)
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh dictionary on every call, so changes a caller makes to it never reach
    ''' g_WebUI.queryString. A value that passes IsNumeric is stored as the Double returned by Val,
    ''' and every other value is stored as a string, so "?page=2&amp;name=abc" gives page = 2.0 and
    ''' name = "abc".
    ''' </summary>
    Public Function queryString() As Dictionary(Of String, Object)
        Dim _dicRet As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim qsCol As System.Collections.Specialized.NameValueCollection = g_WebUI.queryString

        For Each strkey As String In qsCol.AllKeys
            If _dicRet.ContainsKey(strkey) Then _dicRet.Remove(strkey)
            If IsNumeric(qsCol.Item(strkey)) Then
                _dicRet.Add(strkey, Val(qsCol.Item(strkey)))
            Else
                _dicRet.Add(strkey, qsCol.Item(strkey))
            End If
        Next

        Return _dicRet
    End Function

    Public Function isBackButtonEnabled() As Boolean
        Return g_WebUI.isBackButtonEnabled
    End Function

    Public Function isUIDisabled() As Boolean
        Return g_WebUI.isUIDisabled
    End Function

    ''' <summary>
    ''' Blocks the calling thread for ms milliseconds, then returns ms unchanged so the caller gets
    ''' a value back.
    ''' </summary>
    Function sleep(ms As Integer) As Integer
        Threading.Thread.Sleep(ms)
        Return ms
    End Function

    ''' <summary>
    ''' CInt rounds to the nearest integer, with halves going to the even neighbour, so 12.5 is
    ''' stored as 12 and 13.5 as 14.
    ''' </summary>
    Sub setScrollPos(pos As Double)
        _scrollPos = CInt(pos)
    End Sub

    Function getscrollPos() As Integer
        Return _scrollPos
    End Function

    ''' <summary>
    ''' Adds the key if it is new and overwrites it otherwise, so setting the same key twice keeps
    ''' only the last value.
    ''' </summary>
    Sub setGlobalState(key As String, o As Object)
        If _globalState.ContainsKey(key) Then
            _globalState(key) = o
        Else
            _globalState.Add(key, o)
        End If
    End Sub

    ''' <summary>
    ''' Returns defaultVal only when the key is absent; a key stored with Nothing returns Nothing,
    ''' not defaultVal.
    ''' </summary>
    Function getGlobalState(key As String, Optional defaultVal As Object = Nothing) As Object
        If _globalState.ContainsKey(key) Then
            Return _globalState(key)
        Else
            Return defaultVal
        End If
    End Function

    Sub clearAllGlobalState()
        _globalState.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing when the key is absent.
    ''' </summary>
    Sub clearGlobalState(key As String)
        If _globalState.ContainsKey(key) Then
            _globalState.Remove(key)
        End If
    End Sub

    ''' <summary>
    ''' The order matters here. The browser-level back runs first. The page's permission to close is
    ''' checked before anything is popped, so a refusal leaves History and the page state untouched.
    ''' The stashed handler and state are captured before the url check, so an entry with no url
    ''' still updates them, and the entry is still consumed.
    ''' </summary>
    Sub goBack(Optional lastPageWasExternal As Boolean = False)

        If g_WebUI IsNot Nothing AndAlso Not g_WebUI.AllowBackNav Then
            Return
        End If

        ' The browser's own GoBack goes through runOnUIThread, and it runs only while the web view
        ' is visible and the browser reports CanGoBack.
        If g_WebUI._webViewIsVisible Then g_WebUI.runOnUIThread(Sub()
                                                                    If g_WebUI.BrowserWebView.GetBrowser().CanGoBack Then g_WebUI.BrowserWebView.GetBrowser.GoBack()
                                                                End Sub)

        'Only close down the page if the page overrides pageAllowedToCloseDown()
        If Not g_WebUI.currentPageAllowedToCloseDown() Then Return

        ' With an empty history there is no entry to return to, so nothing more changes.
        If g_WebUI.History.Count = 0 Then Return

        ' Pop removes the entry, so each call that reaches this point shortens History by one.
        Dim res As HistoryElement = g_WebUI.History.Pop

        ' The handler moves from the history entry into g_WebUI._restoreThisHandler, where
        ' RestorePageState later reads it. Clearing it on the entry leaves _restoreThisHandler as
        ' the only reference kept here.
        If res.PageHandler IsNot Nothing Then
            g_WebUI._restoreThisHandler = res.PageHandler
            res.PageHandler = Nothing
        End If

        ' The state persisted for the page we return to; OnLoadStart hands it on.
        restoreThisPageState = If(g_WebUI._pageState.ContainsKey(res.instanceID), g_WebUI._pageState(res.instanceID), Nothing)
        ' When the popped entry was the last one, no remaining entry can need persisted state, so
        ' all of it is dropped.
        If g_WebUI.History.Count = 0 Then g_WebUI._pageState.Clear()

        If lastPageWasExternal Then
            _forceReloadAfterNav = True
        Else
            _forceReloadAfterNav = False
        End If

        If res.url Is Nothing OrElse res.url.Length = 0 Then
            Return
        End If

        ' A url with no dot gets ".html" added, so "settings" becomes "settings.html"; "page.htm"
        ' is left as it is.
        If Not res.url.Contains(".") Then res.url = String.Format("{0}.html", res.url)

        ' All of these flags are set before the location changes, so the load that follows sees
        ' them. For an instanceID of "p1", the load-end code is _e.restorePageStateInvoke('p1').
        With g_WebUI
            ._restorePageState = True
            ._arrivedViaBackButton = True 'ONLY set this for the screen when processing.
            ._setScrollPosOnLoadEnd = res.scrollPos
            ._forceReloadOnNav = _forceReloadAfterNav
            ._executeCodeOnLoadEnd = String.Format("_e.restorePageStateInvoke('{0}')", res.instanceID)
            ' The url is placed between single quotes inside the script, so it is used exactly as
            ' it was stored in the history entry.
            .executeJavaScript("window.location.href = '" & res.url & "';")
        End With

    End Sub

    ''' <summary>
    ''' Both handlers must be BasePageHandlers; a plain IPageHandler keeps no page state.
    ''' </summary>
    Sub RestorePageState()
        ' The active handler receives the handler that goBack stashed, through PreviousPageState;
        ' if either handler is not a BasePageHandler, nothing happens.
        If Not TypeOf g_WebUI.ActiveHandler Is BasePageHandler Then Return
        If Not TypeOf g_WebUI._restoreThisHandler Is BasePageHandler Then Return
        CType(g_WebUI.ActiveHandler, BasePageHandler).PreviousPageState(CType(g_WebUI._restoreThisHandler, BasePageHandler))

    End Sub

    Sub clearHistory()
        g_WebUI.clearHistory()
    End Sub

    Sub inputFocus(b As Boolean)
        g_WebUI.inputFieldHasFocus = b
    End Sub

    ''' <summary>
    ''' The command is lower-cased, so "MIN" and "min" behave the same, and an unrecognised command
    ''' does nothing. Every branch runs through runOnUIThread; "min" also refreshes the title bar
    ''' icons after minimizing.
    ''' </summary>
    Sub win(cmd As String)
        g_WebUI.runOnUIThread(Sub()

                                  Select Case cmd.ToLower
                                      Case "expand"
                                          g_WebUI.setToLargestWindowed()
                                          Exit Select
                                      Case "shrink"
                                          g_WebUI.shrinkRezToSmallestSize()
                                          Exit Select
                                      Case "full"
                                          g_WebUI.increaseRezToMaximize()
                                          Exit Select
                                      Case "restore"
                                          g_WebUI.decreaseToWindowed()
                                          Exit Select
                                      Case "min"
                                          g_WebUI.minimizeForm()
                                          g_WebUI.updateTitleBarIcons()
                                          Exit Select
                                      Case "close"
                                          g_WebUI._appForm.Close()
                                          Exit Select
                                  End Select

                              End Sub)
    End Sub

    Sub userCancel()
        g_WebUI.userCancel()
    End Sub

    ''' <summary>
    ''' Parses the html snippet with HtmlAgilityPack and passes the document root node ("/") and the
    ''' id to fireClickHandler; if no root node comes back, no handler is fired.
    ''' </summary>
    Sub clickHandlerFired(ByVal id As String, ByVal html As String)
        Dim oDoc As New HtmlAgilityPack.HtmlDocument
        oDoc.LoadHtml(html)
        Dim el As HtmlAgilityPack.HtmlNode = oDoc.DocumentNode.SelectSingleNode("/")
        If el Is Nothing Then Return
        g_WebUI.fireClickHandler(id, el)
    End Sub

    ''' <summary>
    ''' Every element this method disables also gets the marker class disabled-by-eui, and elements
    ''' that were already disabled are skipped, so enableUI re-enables only what was disabled here.
    ''' </summary>
    Sub disableUI()
        g_WebUI._userRequestedCancelProcess = False
        g_WebUI._uiDisabled = True

        'Don't change the disabled state if 
        g_WebUI.executeJavaScript("if ($('.eui-back').hasClass('disabled')) {$('.eui-back').addClass('force-disable-after-enable')}")

        g_WebUI.executeJavaScript("$('a').not('.disabled').addClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.disable-ui').not('.disabled').addClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.ui.button').not('.disabled').addClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.ui.checkbox').not('.disabled').addClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('a.ui').not('.disabled').addClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.menu .item').not('.disabled').addClass('ui disabled disabled-by-eui')")

        'Remove the disable css class from ele.  Keep the default value
        g_WebUI.executeJavaScript("$('.always-enabled-when-ui-disabled').removeClass('disabled');")

        ' The native controls are switched as well as the page elements, through
        ' disableEnableControls(False).
        g_WebUI.disableEnableControls(False)

        g_WebUI.UIDisabled = True

    End Sub

    ''' <summary>
    ''' Reverses disableUI: only elements carrying both disabled and disabled-by-eui are re-enabled.
    ''' It also hides the disabling overlay and the global cancel button, and clears the NAVDisabled
    ''' flag as well as UIDisabled.
    ''' </summary>
    Sub enableUI()
        g_WebUI._userRequestedCancelProcess = False
        g_WebUI._uiDisabled = False
        g_WebUI.disableEnableControls(True)
        g_WebUI.executeJavaScript("$('.disable-ui.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('a.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.ui.button.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.ui.checkbox.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('a.ui.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.menu .item.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')")
        g_WebUI.executeJavaScript("$('.disablingDiv').hide();")
        g_WebUI.executeJavaScript("$('.disable-ui').css('visibility', '');")
        g_WebUI.executeJavaScript("$('.btn-global-cancel').hide();")
        ' This runs last because the anchor pass above may have re-enabled a back button; elements
        ' that disableUI found already disabled are disabled again here, and their marker is
        ' removed.
        g_WebUI.executeJavaScript("$('.force-disable-after-enable').addClass('disabled').removeClass('force-disable-after-enable')")
        g_WebUI.NAVDisabled = False
        g_WebUI.UIDisabled = False
    End Sub

    Sub disableModal()
        g_WebUI.executeJavaScript("$('.show-modal').hide();")
        g_WebUI.executeJavaScript("$('.disable-modal').css('visibility', 'hidden');")
    End Sub

    Sub enableModal()
        g_WebUI.executeJavaScript("$('.show-modal').show();")
        g_WebUI.executeJavaScript("$('.disable-modal').css('visibility', '');")
    End Sub

    ''' <summary>
    ''' alwaysEnabled is added straight after 'a' to form a selector, so ".keep" re-enables
    ''' $('a.keep'). An empty argument gives $('a'), which removes disabled from every anchor,
    ''' including anchors that were disabled before this call.
    ''' </summary>
    Sub disableNAV(alwaysEnabled As String)
        g_WebUI.executeJavaScript("$('a').not('.disabled').addClass('disabled nav-disabled');")
        g_WebUI.executeJavaScript(String.Format("$('a{0}').removeClass('disabled nav-disabled');", alwaysEnabled))
        ' Each control is disabled only if it was enabled, and enable-after-ui-enable records that
        ' this method was the one that disabled it.
        g_WebUI.executeJavaScript("if(!$('.disable-nav').hasClass('disabled')){ $('.disable-nav').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if(!$('.eui-back-user').hasClass('disabled')){ $('.eui-back-user').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if(!$('.eui-refresh-user').hasClass('disabled')){ $('.eui-refresh-user').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if(!$('.eui-win-close-user').hasClass('disabled')){ $('.eui-win-close-user').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if(!$('.eui-win-min-user').hasClass('disabled')){ $('.eui-win-min-user').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if(!$('.eui-win-restore-user').hasClass('disabled')){ $('.eui-win-restore-user').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if(!$('.eui-win-full-user').hasClass('disabled')){ $('.eui-win-full-user').addClass('disabled').addClass('enable-after-ui-enable');}")
        g_WebUI.NAVDisabled = True
    End Sub

    ''' <summary>
    ''' Re-enables only elements carrying the nav-disabled or enable-after-ui-enable marker, so
    ''' controls that were disabled before disableNAV ran stay disabled.
    ''' </summary>
    Sub enableNAV()
        g_WebUI.executeJavaScript("$('a.nav-disabled').removeClass('disabled nav-disabled');")
        g_WebUI.executeJavaScript("if($('.disable-nav').hasClass('enable-after-ui-enable')){ $('.disable-nav').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if($('.eui-back-user').hasClass('enable-after-ui-enable')){ $('.eui-back-user').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if($('.eui-refresh-user').hasClass('enable-after-ui-enable')){ $('.eui-refresh-user').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if($('.eui-win-close-user').hasClass('enable-after-ui-enable')){ $('.eui-win-close-user').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if($('.eui-win-min-user').hasClass('enable-after-ui-enable')){ $('.eui-win-min-user').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if($('.eui-win-restore-user').hasClass('enable-after-ui-enable')){ $('.eui-win-restore-user').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.executeJavaScript("if($('.eui-win-full-user').hasClass('enable-after-ui-enable')){ $('.eui-win-full-user').removeClass('disabled').removeClass('enable-after-ui-enable');}")
        g_WebUI.NAVDisabled = False
    End Sub

    Sub goToPage(page As String, Optional includeInHistory As Boolean = True)
        g_WebUI.GoToPage(page, includeInHistory)
    End Sub

    Function getSetting(key As String, defaultValue As Object) As Object
        Return g_WebUI.getSetting(key, defaultValue)
    End Function

    Sub saveSetting(key As String, value As Object)
        g_WebUI.saveSetting(key, value)
    End Sub

    Function gzipUnzip(str As String) As String
        Return g_WebUI.Compression.UnZipString(str)
    End Function

    Function zip(str As String) As String
        Return g_WebUI.Compression.ZipString(str)
    End Function

    Sub exitApp()
        g_WebUI.exitApp()
    End Sub

    ''' <summary>
    ''' Describes one entry of the JSON array that randomProb reads, for example
    ''' [{"prob":3,"result":"a"},{"prob":1,"result":"b"}].
    ''' </summary>
    Private Class ProbData
        Public prob As Integer = 0
        Public result As Object = Nothing
    End Class

    Function isModalMode() As Boolean
        Return g_WebUI._modalMode
    End Function

    Sub showPleaseWait()
        g_WebUI.showPleaseWait()
    End Sub

    Sub hidePleaseWait()
        g_WebUI.hidePleaseWait()
    End Sub

    Sub messagePump()
        g_WebUI.messagePump()
    End Sub

    ''' <summary>
    ''' A seed of 0 is replaced with Environment.TickCount, so 0 cannot be passed as an explicit
    ''' seed. Calling this again replaces the generator.
    ''' </summary>
    Sub randomInit(Optional seed As Integer = 0)
        If seed = 0 Then seed = Environment.TickCount

        _random = New MiscUtils.RandomGen(seed)
        _randomInit = True
    End Sub

    Function randomProb(json As String) As Object
        If Not _randomInit Then randomInit()
        Dim dat As List(Of ProbData) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of ProbData))(json)
        ' Each call rolls on its own table, drawn from the seeded generator.
        Dim table As New MiscUtils.RandomGen(_random.randomRange(1, Integer.MaxValue - 1))
        ' Weights are added in the order they appear in the JSON array.
        For Each probEle As ProbData In dat
            table.addWeightedResult(probEle.prob, probEle.result)
        Next

        Return table.roll

    End Function

    ''' <summary>
    ''' Seeds the generator on first use if randomInit has not been called yet.
    ''' </summary>
    Function randomRange(startRange As Integer, endRange As Integer) As Integer
        If Not _randomInit Then randomInit()
        Return _random.randomRange(startRange, endRange)
    End Function

    Public Sub playSound(fil As String)
        g_WebUI.Audio.play(fil, False)
    End Sub

    Public Sub say(txt As String)
        g_WebUI.Speech.say(txt, 1, False, 100)
    End Sub

    Sub showDevTools()
        g_WebUI.ShowDevTools()
    End Sub

    ''' <summary>
    ''' Only clears the _failsafeHideCheck flag on g_WebUI.
    ''' </summary>
    Sub clearFailSafe()
        g_WebUI._failsafeHideCheck = False
    End Sub

End Class

''' <summary>
''' Dispatches a method name coming from script to a handler object through late-bound CallByName,
''' and returns the result as a JSON string.
''' </summary>
Public Class Proxy

    ''' <summary>
    ''' The auto-property's backing field is _ActiveHandler, and VB names are case-insensitive, so
    ''' the _activeHandler used further down reads this same value.
    ''' </summary>
    Public Property ActiveHandler As Object = Nothing

    ''' <summary>
    ''' There are three routes. With usePageHandler set, the call goes to ActiveHandler. A name such
    ''' as "Widget.load", without a this. prefix, goes to the include handler whose type name is
    ''' Widget. Any other name goes to the master page handler if it has that function, and
    ''' otherwise to ActiveHandler.
    ''' </summary>
    Public Function invoke(ByVal method As String, ByVal jsonIn As String, Optional ByVal usePageHandler As Boolean = False) As String

        Dim retJsonString As String = Nothing

        'If we are using the page handler then we will only ever the one ele.
        If usePageHandler Then
            Try
                ' Serializer settings are refreshed before every page-handler call.
                g_WebUI.JSON.RefreshSerializerSettings()
                Dim res As Object = Nothing

                ' In this branch the raw JSON string is passed as the argument, not deserialized;
                ' an empty string or "{}" passes Nothing. Any exception makes the method return
                ' Nothing.
                If jsonIn <> "" AndAlso jsonIn <> "{}" Then
                    res = CallByName(ActiveHandler, method, CallType.Get, g_WebUI, jsonIn)
                Else
                    res = CallByName(ActiveHandler, method, CallType.Get, g_WebUI, Nothing)
                End If

                retJsonString = Newtonsoft.Json.JsonConvert.SerializeObject(res)

            Catch ex As Exception
                retJsonString = Nothing
            End Try
            Return retJsonString

        ElseIf method.Contains(".") AndAlso Not method.StartsWith("this.") Then

            'They are again trying to call a method in a page incldue instance.  
            Dim objectinstance As String = method.Split(".")(0)
            method = method.Split(".")(1)

            'HANDLE ANDREQUEST FOR INCLUDE
            For Each kvp As KeyValuePair(Of String, IPageIncludeHandler) In g_WebUI._dicIncludeHandlers
                ' Type names are compared case-insensitively, and the first match handles the
                ' call; if no handler matches, the loop ends and Nothing is returned.
                If TypeName(kvp.Value).ToLower = objectinstance.ToLower Then
                    Dim objectHandler As IPageIncludeHandler = kvp.Value
                    Dim res As Object = Nothing
                    ' A trivial function is passed to runOnUIThreadSync before the call is made;
                    ' the CallByName below still runs on the current thread.
                    g_WebUI.runOnUIThreadSync(Function()
                                                  Threading.Thread.Sleep(1)
                                                  Return 0
                                              End Function)

                    ' Unlike the page-handler branch, "{}" is deserialized and passed here; only
                    ' an empty string passes Nothing.
                    If jsonIn <> "" Then
                        res = CallByName(objectHandler, method, CallType.Get, g_WebUI, Newtonsoft.Json.JsonConvert.DeserializeObject(jsonIn))
                    Else
                        res = CallByName(objectHandler, method, CallType.Get, g_WebUI, Nothing)
                    End If

                    ' JsonConvert.DefaultSettings is process-wide in Newtonsoft.Json, so this
                    ' setting also applies to every later SerializeObject call made without
                    ' explicit settings.
                    Newtonsoft.Json.JsonConvert.DefaultSettings =
                            Function() New Newtonsoft.Json.JsonSerializerSettings() With {
                                .PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.None
                            }

                    retJsonString = Newtonsoft.Json.JsonConvert.SerializeObject(res)
                    Return retJsonString
                End If

            Next

            Return Nothing

        Else

            ' The master page handler is tried first, unless the name starts with "this.", which
            ' always sends the call to the active page handler.
            If ActiveHandler IsNot Nothing Then
                Dim NoActivePage As Boolean = False

                'See if the method exists in the master page first;
                If g_WebUI.masterPageHandler IsNot Nothing AndAlso
                   Not method.StartsWith("this.") AndAlso
                   g_WebUI._factory.functionExistsInInstance(TypeName(g_WebUI.masterPageHandler), method) Then

                    Dim masterRes As Object = Nothing
                    g_WebUI.runOnUIThreadSync(Function()
                                                  Threading.Thread.Sleep(1)
                                                  Return 0
                                              End Function)
                    If jsonIn <> "" Then
                        masterRes = CallByName(g_WebUI.masterPageHandler, method, CallType.Get, g_WebUI, Newtonsoft.Json.JsonConvert.DeserializeObject(jsonIn))
                    Else
                        masterRes = CallByName(g_WebUI.masterPageHandler, method, CallType.Get, g_WebUI, Nothing)
                    End If

                    Newtonsoft.Json.JsonConvert.DefaultSettings =
                            Function() New Newtonsoft.Json.JsonSerializerSettings() With {
                                .PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.None
                            }
                    retJsonString = Newtonsoft.Json.JsonConvert.SerializeObject(masterRes)
                    Return retJsonString

                ElseIf NoActivePage Then

                    'If the method invocation does not exist in the master page and the page has not changed then.
                    Return Nothing
                End If

                ' Replace removes every "this." in the name, so "this.save" becomes "save".
                If method.StartsWith("this.") Then method = method.Replace("this.", "")

                Newtonsoft.Json.JsonConvert.DefaultSettings =
                        Function() New Newtonsoft.Json.JsonSerializerSettings() With {
                            .PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.None
                        }

                Dim res As Object = Nothing

                ' A failing call or serialization is swallowed, and the caller gets Nothing.
                Try
                    If jsonIn <> "" AndAlso jsonIn <> "{}" Then
                        res = CallByName(_activeHandler, method, CallType.Get, g_WebUI, Newtonsoft.Json.JsonConvert.DeserializeObject(jsonIn))
                    Else
                        res = CallByName(_activeHandler, method, CallType.Get, g_WebUI, Nothing)
                    End If

                    retJsonString = Newtonsoft.Json.JsonConvert.SerializeObject(res)
                Catch ex As Exception
                    retJsonString = Nothing
                End Try

                Return retJsonString
            Else
                ' This string is what script receives when no page handler is active.
                Return "{error: 'No active page'}"
            End If
        End If

    End Function
End Class

''' <summary>
''' Reaches an include handler by its key in _dicIncludeHandlers, not by its type name as
''' Proxy.invoke does, and the JSON argument is always deserialized before the call.
''' </summary>
Public Class ProxyInclude
    Sub New()
        Newtonsoft.Json.JsonConvert.DefaultSettings =
                Function() New Newtonsoft.Json.JsonSerializerSettings() With {
                    .PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.None
                }
    End Sub

    Public Function invoke(ByVal includeContext As String, ByVal method As String, ByVal jsonIn As String) As String

        'Load in default serializer settings.
        Newtonsoft.Json.JsonConvert.DefaultSettings =
                Function() New Newtonsoft.Json.JsonSerializerSettings() With {
                    .PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.None
                }

        ' Nothing is turned into an empty string before the JSON argument is deserialized.
        If jsonIn Is Nothing Then jsonIn = ""

        If g_WebUI._dicIncludeHandlers.ContainsKey(includeContext) Then
            Dim objectHandler As IPageIncludeHandler = g_WebUI._dicIncludeHandlers(includeContext)
            Dim res As Object = Nothing

            If g_WebUI._appForm.InvokeRequired Then
            End If
            res = CallByName(objectHandler, method, CallType.Get, g_WebUI, Newtonsoft.Json.JsonConvert.DeserializeObject(jsonIn))

            ' A result of Nothing is sent as the JSON string "", that is, two quote characters, so
            ' the caller always receives a value.
            If res IsNot Nothing Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(res)
            Else
                Return Newtonsoft.Json.JsonConvert.SerializeObject("")
            End If
        Else
            'WE CAN'T RETURN "" Cause then the parser thinks our return obj is missing.
            Return "{}"
        End If
    End Function
End Class
