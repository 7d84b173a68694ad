Imports CefSharp

''' <summary>A page that records leaving (CloseDown), the leave question (QueryUnload, vetoed while Veto) and PreviousPageState.</summary>
Public Class NavPage
    Inherits RecordingPage
    ''' <summary>
    ''' This is shared by every NavPage instance. Tests turn it back off after use, in a Finally
    ''' where an assert could skip it.
    ''' </summary>
    Public Shared Veto As Boolean
    Public Overrides Sub CloseDown(webui As WebUI)
        TestApp.Record($"{Me.GetType().Name}.CloseDown")
    End Sub
    Public Overrides Sub QueryUnload(webui As WebUI, ByRef cancel As Boolean)
        TestApp.Record($"{Me.GetType().Name}.QueryUnload")
        ' A True cancel refuses the leave. The call is recorded either way, so tests can tell a
        ' refusal by the page from one made without asking it.
        cancel = Veto
    End Sub
    Public Overrides Sub PreviousPageState(prev As BasePageHandler)
        ' The back test compares the recorded instance ID with the one taken before leaving
        ' NavOne.
        TestApp.Record("PreviousPageState " & prev.instanceID)
    End Sub
End Class

Public Class NavOne
    Inherits NavPage
    Implements IHotKeyHandler
    ''' <summary>Takes Enter and Esc; other keys go on to the app.</summary>
    Public Function HandleHotKey(webui As WebUI, windowsKeyCode As Integer) As Boolean Implements IHotKeyHandler.HandleHotKey
        TestApp.Record("NavOne.HotKey " & windowsKeyCode)
        ' Enter is 13 and Escape is 27; these return True and count as handled. Other keys, such
        ' as K (75), return False, so NavApp may receive them.
        Return windowsKeyCode = Keys.Enter OrElse windowsKeyCode = Keys.Escape
    End Function
End Class

''' <summary>
''' NavTwo, NavFlags, NavScene and NavModal differ only in class name. The recorded entries carry
''' that name, as in "NavTwo.QueryUnload".
''' </summary>
Public Class NavTwo
    Inherits NavPage
End Class

Public Class NavFlags
    Inherits NavPage
End Class

Public Class NavScene
    Inherits NavPage
End Class

Public Class NavModal
    Inherits NavPage
End Class

''' <summary>A handler that is an IPageHandler only, not a BasePageHandler.</summary>
Public Class NavPlain
    Implements IPageHandler
    Public Sub OnLoadStart(webui As WebUI, q As Specialized.NameValueCollection) Implements IPageHandler.OnLoadStart
    End Sub
    Public Sub JavaScriptContextCreated(webui As WebUI) Implements IPageHandler.JavaScriptContextCreated
    End Sub
    Public Sub OnLoadEnd(webui As WebUI, q As Specialized.NameValueCollection) Implements IPageHandler.OnLoadEnd
        TestApp.Record("NavPlain.OnLoadEnd")
    End Sub
    Public Sub CloseDown(webui As WebUI) Implements IPageHandler.CloseDown
        TestApp.Record("NavPlain.CloseDown")
    End Sub
    ''' <summary>
    ''' cancel is never set, so a NavPlain page never refuses a leave.
    ''' </summary>
    Public Sub QueryUnload(webui As WebUI, ByRef cancel As Boolean) Implements IPageHandler.QueryUnload
    End Sub
    Public Function OnDYNURLRequest(name As String, q As Dictionary(Of String, Object), ByRef content As Object) As Boolean Implements IPageHandler.OnDYNURLRequest
        ' Returning False from both request hooks leaves dynamic URLs and tags unserved by this
        ' handler.
        Return False
    End Function
    Public Function OnDynamicTagRequest(tagName As String, attributes As Dictionary(Of String, Object), ByRef content As Object) As Boolean Implements IPageHandler.OnDynamicTagRequest
        Return False
    End Function
End Class

Public Class NavDialog
    Implements IPageModal
    Public Sub OnHostPageLoad(webui As WebUI, page As IPageHandler) Implements IPageModal.OnHostPageLoad
        TestApp.Record("NavDialog.OnHostPageLoad " & page.GetType().Name)
    End Sub
    Public Sub OnHostPageCloseDown(webui As WebUI) Implements IPageModal.OnHostPageCloseDown
        TestApp.Record("NavDialog.OnHostPageCloseDown")
    End Sub
    Public Sub OnShow(webui As WebUI, page As IPageHandler, params As Object) Implements IPageModal.OnShow
        ' CStr makes params of "7" record as "NavDialog.OnShow 7".
        TestApp.Record("NavDialog.OnShow " & CStr(params))
    End Sub
    Public Sub OnShowFromLink(webui As WebUI, page As IPageHandler, q As Dictionary(Of String, Object)) Implements IPageModal.OnShowFromLink
        ' The link query must contain "k"; the Dictionary indexer throws KeyNotFoundException
        ' otherwise.
        TestApp.Record("NavDialog.OnShowFromLink " & CStr(q("k")))
    End Sub
    Public Sub OnClose(webui As WebUI, page As IPageHandler) Implements IPageModal.OnClose
        TestApp.Record("NavDialog.OnClose")
    End Sub
End Class

''' <summary>The app object for the key tests: records the keys no page took.</summary>
Public Class NavApp
    Inherits EuiApp
    Public Overrides Function HandleHotKey(webui As WebUI, windowsKeyCode As Integer) As Boolean
        TestApp.Record("NavApp.HotKey " & windowsKeyCode)
        ' Returning True takes every key that the page passed on.
        Return True
    End Function
End Class

''' <summary>Sees each find result (count:ordinal) on its way to the find box.</summary>
Public Class FindSpy
    Implements IFindHandler
    ''' <summary>
    ''' Inner must be set before the first result arrives. Forwarding to it keeps the find box
    ''' updating while results are being watched.
    ''' </summary>
    Public Inner As IFindHandler
    ''' <summary>
    ''' A concurrent queue is used because results are added from the browser's callback while the
    ''' test thread counts and reads them.
    ''' </summary>
    Public ReadOnly Found As New Concurrent.ConcurrentQueue(Of String)
    Public Sub OnFindResult(b As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, rect As Structs.Rect, ordinal As Integer, finalUpdate As Boolean) Implements IFindHandler.OnFindResult
        Inner.OnFindResult(b, browser, identifier, count, rect, ordinal, finalUpdate)
        ' The entry is "count:ordinal". Three matches with the second one current give "3:2".
        Found.Enqueue($"{count}:{ordinal}")
    End Sub
End Class

''' <summary>
''' Every test here drives the one shared TestApp browser, so the whole class sits in the xUnit
''' "app" collection, whose tests do not run in parallel with each other.
''' </summary>
<Collection("app")>
Public Class NavTests
    Private Shared ReadOnly Property W As WebUI
        Get
            Return TestApp.WebUI
        End Get
    End Property

    Private Shared Function Has(entry As String) As Boolean
        Return TestApp.Recorded().Contains(entry)
    End Function

    ''' <summary>The scripts the page was sent after the first skip ones.</summary>
    Private Shared Function ScriptsSince(skip As Integer) As String
        ' ExecutedScripts only grows. Callers take its Count as a mark before an action, and
        ' skipping that many leaves only the scripts sent since, joined by LF.
        Return String.Join(vbLf, TestApp.Browser().ExecutedScripts.Skip(skip))
    End Function

    ''' <summary>A key as the browser stand-in hands it on: RawKeyDown, then KeyUp.</summary>
    Private Shared Sub Key(code As Keys, Optional flags As CefEventFlags = CefEventFlags.None)
        Dim b = TestApp.Browser()
        ' Each of RawKeyDown and KeyUp goes first to OnPreKeyEvent. OnKeyEvent only runs when the
        ' pre-event did not consume the key.
        For Each type In {KeyType.RawKeyDown, KeyType.KeyUp}
            Dim shortcut = False
            If Not b.KeyboardHandler.OnPreKeyEvent(b, b.GetBrowser(), type, code, code, flags, False, shortcut) Then
                b.KeyboardHandler.OnKeyEvent(b, b.GetBrowser(), type, code, code, flags, False)
            End If
        Next
    End Sub

    ''' <summary>A key on a form the way Windows Forms raises it.</summary>
    Private Shared Function FormKey(f As Form, raise As String, k As Keys) As Boolean
        ' OnKeyUp and OnKeyDown are protected members of Control, so they are invoked through
        ' reflection on the form. Returning True lets the call sit inside a Func passed to OnUI.
        GetType(Control).GetMethod(raise, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {New KeyEventArgs(k)})
        Return True
    End Function

    ''' <summary>Asks to leave the page; the leave is refused without asking the page (nothing recorded in 2 s).</summary>
    Private Shared Sub Refused(leave As Action)
        TestApp.Clear()
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        leave()
        Assert.True(TestApp.WaitFor(Function() ScriptsSince(mark).Contains("eui-before-leave-page")))
        ' WaitFor returning False after 2 s means no page or master was asked. On failure, the
        ' message lists what was recorded.
        Assert.False(TestApp.WaitFor(Function() TestApp.Recorded().Any(), 2), String.Join(" ", TestApp.Recorded()))
    End Sub

    <Fact>
    Public Sub LeavingAPageClosesItDownPushesHistoryAndCanBeVetoed()
        TestApp.Navigate("navone.html", "NavOne")
        ' History is cleared so that the counts and Peek below refer only to this test's
        ' navigations.
        W.clearHistory()
        Dim id = CType(W.ActiveHandler, BasePageHandler).instanceID
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        TestApp.Navigate("navtwo.html", "NavTwo")
        Assert.True(Has("NavOne.QueryUnload") AndAlso Has("NavOne.CloseDown"))
        Assert.Equal("http://clr/html/navone.html", W.History.Peek().url)
        Assert.Equal(id, W.History.Peek().instanceID)
        ' Leaving a page asks the browser to persist its state under that page's instance id.
        Assert.Contains($"_e.persistPageStateInvoke('{id}')", ScriptsSince(mark))

        ' The page, then the master, says no; NAV disabled and a visible modal refuse without asking.
        Dim master As New NavPage, appMaster = W.masterPageHandler
        Try
            For Each vetoer In {"NavTwo", "NavPage"}
                TestApp.Clear()
                NavPage.Veto = True
                If vetoer = "NavPage" Then W.masterPageHandler = master
                W.GoToPage("navone.html")
                Assert.True(TestApp.WaitFor(Function() Has(vetoer & ".QueryUnload")))
                NavPage.Veto = False
                W.masterPageHandler = appMaster
            Next
        Finally
            NavPage.Veto = False
            W.masterPageHandler = appMaster
        End Try
        ' Vetoed leaves never close the page down.
        Assert.False(Has("NavTwo.CloseDown"))
        W.disableNAV()
        Refused(Sub() W.Nav("http://clr/html/navone.html"))
        W.enableNAV()
        Assert.True(W.Browser.Address.EndsWith("navtwo.html"))
        ' The refused navigations added nothing, so History still holds only the NavOne entry.
        Assert.Equal(1, W.History.Count)

        ' A plain IPageHandler is a page like any other: it loads, leaves and goes into history.
        TestApp.Clear()
        W.GoToPage("navplain.html")
        Assert.True(TestApp.WaitFor(Function() Has("NavPlain.OnLoadEnd")))
        ' The owned timer ticks on it without an error (it has no TimerTick to call).
        Assert.True(W.ActivateTimer(20))
        ' The 300 ms sleep lets the timer run before it is disabled on the UI thread.
        Threading.Thread.Sleep(300)
        TestApp.OnUI(Function()
                         W.DisableTimer()
                         Return True
                     End Function)
        ' The test fails if any open form is titled "Application Error" after the timer ran.
        Assert.DoesNotContain("Application Error", TestApp.OnUI(Function() Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Text).ToList()))
        TestApp.Navigate("navtwo.html", "NavTwo")
        Assert.True(Has("NavPlain.CloseDown"))
        Assert.Equal("http://clr/html/navplain.html", W.History.Peek().url)

        ' A page no handler serves is marked as outside the app.
        mark = TestApp.Browser().ExecutedScripts.Count
        W.Nav("http://app/navext.html")
        ' A URL no handler serves gets the "External Website:" marker with the address, separated
        ' by a non-breaking space entity.
        Assert.True(TestApp.WaitFor(Function() ScriptsSince(mark).Contains("External Website:&nbsp;http://app/navext.html")))
    End Sub

    <Fact>
    Public Sub QueryStringAndMarkupFlagsTakeEffect()
        TestApp.Navigate("navone.html", "NavOne")
        W.clearHistory()
        ' modal=1 turns modal mode on and disables back. modal=yes does not turn it on.
        TestApp.Navigate("navtwo.html?modal=1", "NavTwo")
        Assert.True(W._modalMode)
        Assert.False(g_API.isBackButtonEnabled())
        TestApp.Navigate("navtwo.html?modal=yes", "NavTwo")
        Assert.False(W._modalMode)
        ' Two entries are NavOne and the first NavTwo. With history=0, leaving the second NavTwo
        ' adds no entry, so the count stays at 2.
        Assert.Equal(2, W.History.Count)
        TestApp.Navigate("navone.html?history=0", "NavOne")
        Assert.Equal(2, W.History.Count)

        TestApp.Navigate("navtwo.html?fullscreen=1&disable_ui=1", "NavTwo")
        Assert.True(W._fullPageMode AndAlso W._uiDisabled)
        ' navflags.html has no query string, so the same two flags have to come from its markup.
        TestApp.Navigate("navflags.html", "NavFlags")
        Assert.True(W._fullPageMode AndAlso W._uiDisabled)
        TestApp.Navigate("navscene.html", "NavScene")
        Assert.True(W._cutsceneMode)
        Assert.False(W._fullPageMode OrElse W._uiDisabled)
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        ' While in cutscene mode, Escape completes the cutscene.
        Key(Keys.Escape)
        Assert.Contains("_e.cutsceneComplete()", ScriptsSince(mark))
        TestApp.Navigate("navone.html", "NavOne") ' keys work again after a page that disabled the UI
        Key(Keys.Enter)
        Assert.True(Has("NavOne.HotKey 13"))
    End Sub

    <Fact>
    Public Sub GoToPageWithoutHistoryPushesNothingForThatNavigationOnly()
        TestApp.Navigate("navone.html", "NavOne")
        W.clearHistory()
        TestApp.Clear()
        ' False skips the history entry for this navigation only. Leaving navtwo afterwards pushes
        ' it as usual.
        W.GoToPage("navtwo.html", False)
        Assert.True(TestApp.WaitFor(Function() Has("NavTwo.OnLoadEnd")))
        Assert.Equal(0, W.History.Count)
        TestApp.Navigate("navone.html", "NavOne")
        Assert.Equal("http://clr/html/navtwo.html", W.History.Peek().url)
    End Sub

    <Fact>
    Public Sub BackRestoresThePreviousPageAndStateSurvives()
        TestApp.Navigate("navone.html", "NavOne")
        W.clearHistory()
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        g_API.goBack()
        ' With empty history, going back sends no location change.
        Assert.DoesNotContain("window.location.href", ScriptsSince(mark))
        Dim id = CType(W.ActiveHandler, BasePageHandler).instanceID
        ' The page state is keyed to this NavOne instance. Global state is kept apart under "nav".
        W.persistState(New Dictionary(Of String, Object) From {{"n", 3}})
        g_API.setGlobalState("nav", 5)
        TestApp.Navigate("navtwo.html", "NavTwo")
        Assert.True(g_API.isBackButtonEnabled())

        mark = TestApp.Browser().ExecutedScripts.Count
        TestApp.Clear()
        g_API.goBack()
        Assert.True(TestApp.WaitFor(Function() Has("NavOne.OnLoadEnd")))
        ' Going back pops the only entry. The restored page then gets its own saved dictionary
        ' back, with n=3.
        Assert.Equal(0, W.History.Count)
        Assert.Equal(3, CType(g_API.restoreThisPageState, Dictionary(Of String, Object))("n"))
        Assert.Contains($"_e.restorePageStateInvoke('{id}')", ScriptsSince(mark))
        g_API.RestorePageState() ' as eui.js's restorePageStateInvoke calls it
        Assert.True(Has("PreviousPageState " & id))
        Assert.Equal(5, g_API.getGlobalState("nav"))
        g_API.clearGlobalState("nav")
        ' Once cleared, "nav" yields the given default.
        Assert.Equal("none", g_API.getGlobalState("nav", "none"))

        ' Backspace goes back, but not while a text field has the focus; F5 reloads without a history entry.
        TestApp.Navigate("clr://html/navtwo", "NavTwo") ' served as navtwo.html: WebUI.url is not the address
        ' Back is pressed with a text field focused and is ignored. The F5 reload then leaves
        ' History at 1 (only NavOne), and a Back without focus returns to NavOne, emptying
        ' History.
        g_API.inputFocus(True)
        Key(Keys.Back)
        g_API.inputFocus(False)
        TestApp.Clear()
        Key(Keys.F5)
        Assert.True(TestApp.WaitFor(Function() Has("NavTwo.OnLoadEnd")))
        Assert.Equal(1, W.History.Count)
        TestApp.Clear()
        Key(Keys.Back)
        Assert.True(TestApp.WaitFor(Function() Has("NavOne.OnLoadEnd")))
        Assert.Equal(0, W.History.Count)

        TestApp.Navigate("navtwo.html", "NavTwo")
        W.HistoryPop()
        ' The second pop on empty History leaves the count at 0 without an error.
        W.HistoryPop()
        Assert.Equal(0, W.History.Count)
        Assert.False(g_API.isBackButtonEnabled())
    End Sub

    <Fact>
    Public Sub PageModalsShowCloseAndFollowTheirHostPage()
        TestApp.Navigate("navmodal.html", "NavModal")
        ' The modal is tied to its host page; OnHostPageLoad receives the host's type name.
        Assert.True(TestApp.WaitFor(Function() Has("NavDialog.OnHostPageLoad NavModal")))
        ' The modal is declared with a path, and shown and closed by it.
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        W.showPageModal("dialogs/NavDialog", "7")
        Assert.True(Has("NavDialog.OnShow 7"))
        ' While a modal is visible, leaving the page is refused without asking the page.
        Refused(Sub() W.GoToPage("navone.html"))
        W.closePageModal("dialogs/NavDialog")
        Assert.True(Has("NavDialog.OnClose"))
        ' The selector uses the path in lower case, "dialogs/navdialog".
        Assert.Contains("$(""eui-modal[IPageModal='dialogs/navdialog']"").show();", ScriptsSince(mark))
        Assert.Contains("$(""eui-modal[IPageModal='dialogs/navdialog']"").hide();", ScriptsSince(mark))

        TestApp.Clear()
        W.showPageModal("pagemodal://dialogs/NavDialog?k=v", Nothing, False) ' as eui.js's link handler calls it
        Assert.True(Has("NavDialog.OnShowFromLink v"))
        ' Escape closes the visible modal.
        Key(Keys.Escape)
        Assert.True(Has("NavDialog.OnClose"))
        W.showPageModal("NavNothing")
        ' An unknown modal name shows nothing.
        Assert.False(W._pageModalIsVisible)

        TestApp.Navigate("navone.html", "NavOne")
        ' Leaving the host page tells its modal through OnHostPageCloseDown.
        Assert.True(Has("NavDialog.OnHostPageCloseDown"))
    End Sub

    <Fact>
    Public Sub ClosingAPageModalFromCodeHidesTheDimmerItsShowShowed()
        TestApp.Navigate("navmodal.html", "NavModal")
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        W.showPageModal("dialogs/NavDialog")
        W.closePageModal("dialogs/NavDialog")
        ' (?s) lets .* cross the LF separators, so the pattern also requires show (black, 0.65) to
        ' come before hide.
        Assert.Matches("(?s)_e\.showGlobalDimmer\('black', 0\.65\);.*_e\.hideGlobalDimmer\(\);", ScriptsSince(mark))
        ' eui.js shows and hides #eui-global-dimmer, which the page holds.
        Assert.Contains("hideGlobalDimmer: () => $('#eui-global-dimmer').hide()", TestApp.Browser().Fetch("http://dll/eui.js").Text)
        Assert.Contains("<div id=""eui-global-dimmer""", TestApp.Browser().GetBrowser().MainFrame.GetSourceAsync().Result)
    End Sub

    <Fact>
    Public Sub UILocksAndOverlays()
        TestApp.Navigate("navone.html", "NavOne")
        Dim mark = TestApp.Browser().ExecutedScripts.Count
        W.disableUI()
        Assert.True(W.UIDisabled)
        ' With the UI disabled, Enter does not reach the page, while Escape (27) still does.
        Key(Keys.Enter)
        Assert.False(Has("NavOne.HotKey 13"))
        Key(Keys.Escape)
        Assert.True(Has("NavOne.HotKey 27"))
        W.enableUI()
        Assert.False(W.UIDisabled)
        W.disableNAV()
        Assert.True(W.NAVDisabled)
        W.enableNAV()
        Assert.False(W.NAVDisabled)
        W.disableModal()
        W.enableModal()
        W.showGlobalDimmer("red", 0.5)
        W.hideGlobalDimmer()
        Dim scripts = ScriptsSince(mark)
        ' Each lock and overlay call is checked by the script fragment it sends to the page.
        For Each expected In {"$('a').not('.disabled').addClass('disabled disabled-by-eui')", "$('a.disabled-by-eui.disabled').removeClass('disabled disabled-by-eui')",
                              "addClass('disabled nav-disabled')", "$('a.nav-disabled').removeClass('disabled nav-disabled');",
                              "$('.show-modal').hide();", "$('.show-modal').show();",
                              "_e.showGlobalDimmer('red', 0.5);", "_e.hideGlobalDimmer();"}
            Assert.Contains(expected, scripts)
        Next
    End Sub

    <Fact>
    Public Sub KeysGoToThePageThenTheAppAndCtrlFFinds()
        TestApp.Navigate("navone.html", "NavOne")
        g_myApp = New NavApp
        Try
            Key(Keys.Enter)
            Key(Keys.K, CefEventFlags.ControlDown)
            Key(Keys.K)
            ' Three presses give exactly three records. Enter stops at NavOne, which takes it. Of
            ' the two K presses, only one reaches the page and then, refused there, the app.
            Assert.Equal({"NavOne.HotKey 13", "NavOne.HotKey 75", "NavApp.HotKey 75"}, TestApp.Recorded().Where(Function(c) c.Contains("HotKey")).ToArray())
        Finally
            ' g_myApp is reset even on failure, so later tests see no app hot key handler.
            g_myApp = Nothing
        End Try

        ' Ctrl+F: find as you type, next, previous; Esc in the box closes it.
        Key(Keys.F, CefEventFlags.ControlDown)
        Assert.True(TestApp.WaitFor(Function() W._findForm IsNot Nothing))
        Dim find = W._findForm
        ' The spy wraps the find form as the browser's FindHandler. Typing "echo" and raising a
        ' key-up starts find-as-you-type.
        Dim spy As New FindSpy With {.Inner = find}
        TestApp.OnUI(Function()
                         W.Browser.FindHandler = spy
                         find.txtFind.Text = "echo"
                         FormKey(find, "OnKeyUp", Keys.O)
                         Return True
                     End Function)
        Assert.True(TestApp.WaitFor(Function() spy.Found.Count = 1))
        For Each button In {find.btnNext, find.btnNext, find.btnPrev}
            Dim before = spy.Found.Count
            Assert.True(TestApp.OnUI(Function() button.Enabled))
            TestApp.OnUI(Function()
                             button.PerformClick()
                             Return True
                         End Function)
            Assert.True(TestApp.WaitFor(Function() spy.Found.Count > before))
        Next
        ' The page has three matches. Typing gives 3:1, Next gives 3:2 and then 3:3, and Prev
        ' gives 3:2.
        Assert.Equal({"3:1", "3:2", "3:3", "3:2"}, spy.Found.ToArray())
        TestApp.OnUI(Function() FormKey(find, "OnKeyDown", Keys.Escape))
        Assert.True(TestApp.WaitFor(Function() W._findForm Is Nothing))
    End Sub

    <Fact>
    Public Sub SettingsComeBackOnTheNextRun()
        ' Each Output call is a separate run; the second reads what the first saved.
        ChildApp.Output("Nav", "save")
        Dim output = ChildApp.Output("Nav", "read")
        Assert.Contains("flag=Boolean:True", output)
        Assert.Contains("count=5", output)
        Assert.Contains("gone=none", output)
    End Sub

    <Fact>
    Public Sub WaitPageLeavesARefusedNavigationAndAnExternalHttpPageShown()
        Using server As New ScrServer
            ' The server supplies a real external http page for the "refuse" step.
            Dim output = ChildApp.Output("Nav", "refuse", server.Url & "page.html")
            Assert.Contains("refused=page", output)
            Assert.Contains("external=page", output)
        End Using
    End Sub

    <Fact>
    Public Sub TheSplashLoadsInFrontOfTheWaitPageAndAKeyOnItShowsTheStartPage()
        Dim output = ChildApp.Output("Nav", "splash")
        Assert.Contains("in front=True", output)
        Assert.Contains("key shows=page True True", output)
        ' With no key, the splash goes by itself, also in front of a plain IPageHandler start page.
        Assert.Contains("plain shows=page True", ChildApp.Output("Nav", "plain"))
    End Sub

    <Fact>
    Public Sub LoadingMessageGoesToTheWaitPagesElement()
        Dim output = ChildApp.Output("Nav", "loading")
        Assert.Contains("element=True", output)
        Assert.Contains("sent=True", output)
    End Sub

    <Fact>
    Public Sub WaitPagesShowTheAppsBackgroundImageOrNone()
        Assert.Contains("bg=True True", ChildApp.Output("Nav", "waitbg"))
        ' In this process no waitBGImageURL is set, so wait.html carries no background image.
        Assert.DoesNotContain("background-image", TestApp.Browser().Fetch("http://dll/wait.html").Text)
    End Sub

    <Fact>
    Public Sub PleaseWaitContextMenuAndTheCloseVeto()
        Dim output = ChildApp.Output("Nav", "ui")
        For Each expected In {"shown=wait", "hidden=page", "menu=NAV_ITEM", "devtools DEV_TOOLS=True", "devtools F12=True", "items=0", "open after veto=True"}
            Assert.Contains(expected, output)
        Next
        ' A click on DEV_TOOLS opens dev tools but never reaches the app's ContextMenuClick.
        Assert.DoesNotContain("menu=DEV_TOOLS", output)
    End Sub
End Class
