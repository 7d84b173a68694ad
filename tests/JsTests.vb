Imports System.Text.RegularExpressions
Imports System.Threading
Imports CefSharp
Imports CefSharp.WinForms

''' <summary>
''' The page-scripting API on the test window: the scripts each call sends (the browser stand-in's
''' record) and the page's calls back into .NET.
''' </summary>
<Collection("app")>
Public Class JsTests
    ''' <summary>The count of scripts sent so far, once the window has done what it was doing.</summary>
    Private Shared Function Quiet() As Integer
        ' Running an empty function through TestApp.OnUI before counting ties the count to a point
        ' the UI thread has reached, so scripts from steps queued ahead of it are already in the
        ' record.
        TestApp.OnUI(Function() True)
        Return TestApp.Browser().ExecutedScripts.Count
    End Function

    ''' <summary>Runs the calls and returns the scripts the main browser was sent meanwhile.</summary>
    Private Shared Function Sent(calls As Action) As List(Of String)
        Dim before = Quiet()
        calls()
        ' Skip(before) assumes ExecutedScripts only grows by appending, so the first before
        ' entries are exactly those counted by Quiet and the rest were sent during calls.
        Return TestApp.Browser().ExecutedScripts.Skip(before).ToList()
    End Function

    <Fact>
    Public Sub DomWritersSendTheScriptTheyReturn()
        ' Each writer targets elements of jspage.html. JsPage's queued console message is sent
        ' during this navigation, outside Sent, so it does not show up in scripts.
        TestApp.Navigate("jspage.html", "JsPage")
        Dim w = TestApp.WebUI
        Dim returned As New List(Of String)
        Dim rule As String = Nothing, hidden As String = Nothing
        Dim scripts = Sent(Sub()
                               ' Each of these writers both sends its script and returns it. They
                               ' are gathered here so the first assertion can check that every
                               ' returned script was also sent, character for character.
                               returned.AddRange({w.addClass("#t", "on"), w.removeClass("#t", "off"), w.setAttr("#t", "title", "x"),
                                                  w.attr("#t", "lang", "en"), w.showElement("#t"), w.css("#t", "color", "red"),
                                                  w.cssSetNumericProp("#t", "left", 5), w.cssNot(".a", ".b", "color", "red"),
                                                  w.setInputText("#i", "say ""hi"" \")})
                               w.clickElement("#b")
                               w.setActiveTab(".menu .item", "two")
                               w.removeElement("#r")
                               w.setVisible("#v", False)
                               w.setDropdownSelection("#d", "3")
                               ' The same call sends the numeric selection 3 unquoted and the
                               ' value x quoted, as the expected list below shows.
                               w.setDropdownSelection("#d", "x")
                               ' A non-zero scroll sends one script that also calls _rafInternal.
                               ' The later call with 0 returns an empty string and sends nothing.
                               w.setScrollTop("#s", 40)
                               ' The returned value is the class name of the style element the
                               ' rule is put in; the assertions below look it up inside the sent
                               ' script.
                               rule = w.addCSSRule(".a", "color", "red")
                               ' Nothing to do, or not to run: the script is not sent.
                               Assert.Equal("", w.setScrollTop("#s", 0))
                               ' With exec:=False the script is only returned. The assertions
                               ' below expect it as the result and find no sent script that
                               ' mentions #h.
                               hidden = w.hideElement("#h", exec:=False)
                           End Sub)
        Assert.All(returned, Sub(s) Assert.Contains(s, scripts))
        ' setInputText's argument, say "hi" \, comes back from the script's val(...) literal as
        ' say 'hi' \. The double quotes were turned into single ones and the backslash was kept.
        Assert.Equal("say 'hi' \", Literal(returned.Last(), "val"))
        For Each expected In {"jQuery(""#t"").addClass(""on"");", "jQuery("".a"").not("".b"").css(""color"",""red"");",
                              "jQuery(""#t"").css(""left"",5);", "jQuery(""#b"").trigger('click');",
                              "_e.setActiveTab('.menu .item', 'two')", "$('#r').remove();", "jQuery(""#v"").css(""display"",""none"");",
                              "_e.dropdownSetSelected('#d', 3);", "_e.dropdownSetSelected('#d', 'x');"}
            Assert.Contains(expected, scripts)
        Next
        ' Assert.Single also proves the scroll script was sent once, not once per call.
        Assert.Single(scripts, Function(s) s.Contains("jQuery(""#s"").scrollTop(40);") AndAlso s.Contains("_rafInternal();"))
        Assert.Single(scripts, Function(s) s.Contains($"<style class='{rule}'>.a {{ color: red !important }}</style>"))
        Assert.Equal("jQuery(""#h"").hide();", hidden)
        Assert.DoesNotContain(scripts, Function(s) s.Contains("#h") OrElse s.Contains("scrollTop(0)"))
    End Sub

    ''' <summary>The text of the string literal passed to method in script, read as JSON (a JavaScript string literal's form).</summary>
    Private Shared Function Literal(script As String, method As String) As String
        ' Group 1 captures the whole double-quoted literal, quotes included, allowing backslash
        ' escapes but no raw line feed. A script ending .html("a\nb"); gives "a\nb", which JSON
        ' turns into a, line feed, b.
        Dim m = Regex.Match(script, $"\.{method}\((""(?:[^""\\\n]|\\.)*"")\);")
        ' The script is the failure message, so a mismatch shows what was actually sent.
        Assert.True(m.Success, script)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(m.Groups(1).Value)
    End Function

    <Fact>
    Public Sub SetHtmlBatchesToastsAndWindowRegionsSendTheirScript()
        ' There is no navigation here; the writers act on whatever page the shared test app
        ' currently shows.
        Dim w = TestApp.WebUI
        Dim direct As String = Nothing
        Dim scripts = Sent(Sub()
                               ' setHTML sends its script at once and also returns it.
                               direct = w.setHTML("#t", "<a href=""x"">it's \</a>" & vbLf & "next")
                               ' Between StartBatch and EndBatch the html calls are gathered into
                               ' one script, sent at EndBatch. The append:=True call becomes an
                               ' append(...) call, and a line feed precedes the #u part.
                               w.html_StartBatch()
                               w.html("#t", "one")
                               w.html("#t", "<b class=""c"">two \</b>", append:=True)
                               w.html("#u", "three")
                               w.html_EndBatch()
                               w.html_StartBatch()
                               w.html("#dropped", "x")
                               ' ClearBatch drops the pending batch, so #dropped is never sent.
                               ' The html call after it is sent on its own, because no batch is
                               ' open any more.
                               w.html_ClearBatch()
                               w.html("#v", "after")
                               ' In the message, single quotes are escaped as \' and double quotes
                               ' as \". progressBar:=True gives showProgress 'bottom', and the
                               ' second argument becomes the title.
                               w.showToast("it's ""done""", "Bob", progressBar:=True)
                               ' mustClickToDismiss gives displayTime 0 and a close icon. Without
                               ' them, the title and progress are empty and the position is top
                               ' right.
                               w.showToast("stay", mustClickToDismiss:=True)
                               ' The left and right regions go through _e functions. The center
                               ' region empties its element with jQuery and appends the text.
                               w.setLeftWindowRegion("<b>L</b>")
                               w.setCenterWindowRegion("C")
                               w.setRightWindowRegion("R")
                           End Sub)
        ' Double quotes become single ones; backslashes and line feeds reach the page as given.
        Assert.StartsWith("jQuery(""#t"").html(", direct)
        Assert.Equal("<a href='x'>it's \</a>" & vbLf & "next", Literal(direct, "html"))
        Assert.Contains(direct, scripts)
        Dim batch = Assert.Single(scripts, Function(s) s.Contains("jQuery(""#t"").html(""one"");"))
        ' In .NET, "." does not match a line feed, so the \n in the pattern requires the #u part
        ' to start on a new line after the append.
        Assert.Matches("html\(""one""\);.*append\(.*\);.*\n.*jQuery\(""#u""\).html\(""three""\);", batch)
        Assert.Equal("<b class='c'>two \</b>", Literal(batch, "append"))
        Assert.DoesNotContain(scripts, Function(s) s.Contains("#dropped"))
        Assert.Contains("jQuery(""#v"").html(""after"");", scripts)
        Dim toast = Assert.Single(scripts, Function(s) s.Contains("message: 'it\'s \""done\""'"))
        Assert.Contains("showProgress: 'bottom', title: 'Bob'", toast)
        Assert.Contains("displayTime: 0, closeIcon: true, showProgress: '', title: '', position: 'top right', message: 'stay'", Assert.Single(scripts, Function(s) s.Contains("'stay'")))
        Assert.Contains("_e.setLeftWindowRegion('<b>L</b>')", scripts)
        Assert.Contains("$('.eui-center-window-region').empty().append('C');", scripts)
        Assert.Contains("_e.setRightWindowRegion('R')", scripts)
    End Sub

    <Fact>
    Public Async Function ReadersSendTheirScriptAndTakeAFailedAnswerAsNoValue() As Task
        Dim w = TestApp.WebUI
        ' Quiet fixes the start of the record, so every script sent by the readers below is
        ' compared in order.
        Dim before = Quiet()
        Dim responses As New List(Of JavascriptResponse) From {
            Await w.getHTML("#t"), Await w.getValue("#i"), Await w.getAttr("#t", "color"), Await w.hasClass("#t", "on"),
            Await w.getInputText("#i"), Await w.getData("#t", "k")}
        ' With no answer from the page, each reader yields a JavascriptResponse whose Success is
        ' False instead of throwing.
        Assert.All(responses, Sub(r) Assert.False(r.Success))
        ' A failed answer maps to 0 for the scroll position, Nothing for the position and plain
        ' evaluations, and the text "null" for the JSON form.
        Assert.Equal(0, Await w.getScrollPosition("#t"))
        Assert.Null(Await w.getElementPositionAbsolute("#t"))
        Assert.Null(Await w.evaluateJavaScript("1"))
        Assert.Equal("null", Await w.evaluateJavaScript_JSON("2"))
        Assert.Null(Await w.evaluateJavaScript(Of String)("4"))
        Assert.Null(w.evaluateJavaScriptSync("6"))
        ' The comparison is exact, so each reader sends exactly one script, in the order it was
        ' awaited. getValue and getInputText both read val(), differing only in the trailing
        ' semicolon.
        Assert.Equal({"$('#t').html();", "$('#i').val();", "jQuery(""#t"").css(""color"");", "$('#t').hasClass('on')", "$('#i').val()",
                      "$('#t').data('k')", "$('#t').scrollTop()", "$('#t').position()", "1", "2", "4", "6"},
                     TestApp.Browser().ExecutedScripts.Skip(before))
    End Function

    <Fact>
    Public Sub FireJSEventTriggersItInThePageThenInTheHandlerAndTheApp()
        TestApp.Navigate("jspage.html", "JsPage")
        ' Setting g_myApp lets the events reach the app's handler too. It is reset in Finally,
        ' since the binding test expects no app object to bind.
        g_myApp = New JsApp
        Dim scripts As List(Of String)
        Try
            scripts = Sent(Sub()
                               ' The event name reaches the page lower-cased. The anonymous object
                               ' goes as JSON inside a single-quoted string, with its apostrophe
                               ' escaped as \'. Without arguments, an empty object {} is passed.
                               TestApp.WebUI.fireJSEvent("Js_Saved", New With {.id = 7, .name = "it's"})
                               TestApp.WebUI.fireJSEvent("Js_Plain")
                           End Sub)
        Finally
            g_myApp = Nothing
        End Try
        Assert.Equal({"$(document).trigger('js_saved', '{""id"":7,""name"":""it\'s""}');", "$(document).trigger('js_plain', {});"}, scripts)
        ' For each event, the page's handler records before the app's handler.
        Assert.Equal({"JsPage.HandleCustomEvent js_saved", "JsApp.HandleCustomEvent js_saved", "JsPage.HandleCustomEvent js_plain", "JsApp.HandleCustomEvent js_plain"},
                     TestApp.Recorded().Where(Function(c) c.Contains("HandleCustomEvent js_")))
    End Sub

    <Fact>
    Public Sub AClickHandlerIsSentToThePageAndThePagesCallReachesIt()
        Dim w = TestApp.WebUI
        Dim reached As New List(Of String)
        Dim scripts = Sent(Sub()
                               w.registerClickHandler("jsGo", ".go", Sub(id, ui, el, attrs) reached.Add("replaced"))
                               ' The same id in other letters replaces the first registration.
                               w.registerClickHandler("JSGO", "#go", Sub(id, ui, el, attrs) reached.Add($"{id} {el} {attrs("class")} {attrs("data-n")}"))
                           End Sub)
        ' The handler list is rebuilt from empty and holds one entry, #go with JSGO. This shows
        ' the lower-case jsGo registration was replaced, not added to.
        Assert.Contains("_e.clickHandlers = [];_e.clickHandlers[0] = [];_e.clickHandlers[0][0] = '#go';_e.clickHandlers[0][1] = 'JSGO';", scripts.Last())
        ' The page reports the handler id and the clicked element's HTML. The callback gets the
        ' element's id, go, and its attributes parsed from that HTML: class ui button and data-n
        ' 3.
        w.API().clickHandlerFired("JSGO", "<button id=""go"" class=""ui button"" data-n=""3"">Go</button>")
        Assert.Equal({"JSGO go ui button 3"}, reached)
    End Sub

    <Fact>
    Public Sub ThePagesBindingRequestsReachTheEngineObjectsTheHandlersAndTheBoundObjects()
        TestApp.Navigate("jsbind.html", "JsBind")
        Dim w = TestApp.WebUI
        Dim repo = TestApp.Browser().JavascriptObjectRepository
        w.BindObject("jsThing", New Object)
        ' Binding the same name twice and unbinding a name never bound are expected to pass
        ' without an exception.
        w.BindObject("jsThing", New Object)
        w.BindObject("jsGone", New Object)
        w.UnBindObject("jsGone")
        w.UnBindObject("jsNever")
        Assert.Contains("jsThing", w.GetBoundObjectNames())
        Assert.DoesNotContain("jsGone", w.GetBoundObjectNames())
        ' These names bind from the page: the engine objects, include, _page, the page's class
        ' with and without an underscore, and the JsModal and JsInclude classes prefixed with an
        ' underscore.
        For Each name In {"_webUI", "_api", "_pageInternal", "include", "_page", "_JsBind", "JsBind", "_JsModal", "_JsInclude", "jsThing"}
            Assert.True(repo.BindObjectFromPage(name), name)
        Next
        ' No app object, no such name: nothing is bound.
        For Each name In {"myApp", "_myApp", "jsNoSuch"}
            Assert.False(repo.BindObjectFromPage(name), name)
        Next
        ' On leaving, the page's names go, so the next page binds its own handler.
        TestApp.Navigate("jspage.html", "JsPage")
        ' After navigating, none of the old page's names remain bound. The unprefixed JsModal and
        ' JsInclude are checked as well.
        Assert.False(repo.IsBound("_page") OrElse repo.IsBound("JsBind") OrElse repo.IsBound("JsModal") OrElse repo.IsBound("JsInclude"))
        Assert.True(repo.BindObjectFromPage("_page"))
    End Sub

    <Fact>
    Public Sub TweensSendTheirTweenMaxScriptAndTheirCompletionReachesTheCallback()
        Dim w = TestApp.WebUI
        Dim done As New List(Of String)
        ' Without the embedded libraries there is no TweenMax: nothing is sent.
        Assert.Empty(Sent(Sub() w.DOMAnimation.tweenSet("#t", "{y: 1}")))
        ' Finally sets this back to False, so later tests again run without TweenMax.
        w._useEmbeddedLibrariesAndCSS = True
        Try
            Dim scripts = Sent(Sub()
                                   ' tweenTo and tweenFromTo first send a set that clears
                                   ' transform, then the tween. tweenTo carries a generated id in
                                   ' onCompleteParams, and that id is what tweenCompleteCallback
                                   ' is called with.
                                   w.DOMAnimation.tweenTo("#t", 0.5, "{x: 100}", MiscUtils.DOMAnimation.EasingStyles.ease_Power2_Out, "p", Sub(sel, p) done.Add($"{sel} {p}"))
                                   w.DOMAnimation.tweenFromTo("#t", 1, "{x: 0}", "{x: 9}")
                                   w.DOMAnimation.tweenSet("#t", "{y: 2}")
                                   w.setElementPositionAbsolute("#t", New ElementPos With {.x = 3, .y = 4})
                               End Sub)
            ' The id is read from scripts(1), the tweenTo script, because scripts(0) is the
            ' clearing set before it.
            Dim uuid = Regex.Match(scripts(1), "'#t','([-0-9a-f]+)'").Groups(1).Value
            Assert.Equal({"TweenMax.set('#t', {clearProps: 'transform'});",
                          $"TweenMax.to('#t', 0.5, {{x: 100, ease: Power2.easeOut, onComplete: _e.tweenComplete, onCompleteParams:['#t','{uuid}', 'p']}});",
                          "TweenMax.set('#t', {clearProps: 'transform'});", "TweenMax.fromTo('#t', 1, {x: 0}, {x: 9, ease: Power0.easeNone});",
                          "TweenMax.set('#t', {y: 2});", "$('#t').css('left', '3px'); $('#t').css('top', '4px');"}, scripts)
            ' An unknown id is ignored: the callback is not run.
            w.tweenCompleteCallback("no-such-tween")
            w.tweenCompleteCallback(uuid)
            ' The callback may run later than this call, so the test waits for it instead of
            ' checking at once.
            Assert.True(TestApp.WaitFor(Function() done.Count > 0))
            ' A second completion for the same id is passed through the UI thread. The exact
            ' single entry then shows the callback runs only once per tween.
            w.tweenCompleteCallback(uuid)
            TestApp.OnUI(Function() True)
            Assert.Equal({"#t p"}, done)
        Finally
            w._useEmbeddedLibrariesAndCSS = False
        End Try
    End Sub

    <Fact>
    Public Sub ConsoleMessagesReachThePageAndDevToolsNotAllowedDoNothing()
        ' JsPage queues one while loading: it is sent once the page has loaded.
        Assert.Single(Sent(Sub() TestApp.Navigate("jspage.html", "JsPage")), "console.info(""queued by JsPage"");")
        Dim w = TestApp.WebUI
        Dim scripts = Sent(Sub()
                               ' The message kind picks the console method: a warning becomes
                               ' console.warn, and the default becomes console.log.
                               w.devToolsConsoleMessage("hello", ConsoleMsg.eui_Warning)
                               w.devToolsConsoleMessage("plain")
                               ' The test app does not allow dev tools. Neither ShowDevTools nor
                               ' the context-menu item tagged DEV_TOOLS sends a script, and no
                               ' headless debug browser exists.
                               w.ShowDevTools()
                               TestApp.OnUI(Function()
                                                TestApp.Form().ContextMenuStrip1.Items.Cast(Of ToolStripItem).Single(Function(i) i.Tag.ToString() = "DEV_TOOLS").PerformClick()
                                                Return True
                                            End Function)
                           End Sub)
        Assert.Equal({"console.warn(""hello"");", "console.log(""plain"");"}, scripts)
        Assert.Null(w.getHeadlessDebugBrowser())
    End Sub

    ''' <summary>Runs a child app to its end and returns the lines it printed.</summary>
    Private Shared Function ChildOutput(mode As String) As String()
        ' The child's output is split on line feeds with empty lines dropped. Each script was
        ' printed on one line, with its own line feeds turned into spaces.
        Return ChildApp.Output(mode).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub ScriptsSentBeforeThePageCanRunThemAreHeldThenSentFirstInOrder()
        Dim lines = ChildOutput("JsQueue")
        ' Substring(6) strips the six-character prefix "main: ".
        Dim main = lines.Where(Function(l) l.StartsWith("main: ")).Select(Function(l) l.Substring(6)).ToList()
        Dim first = main.IndexOf("jsQueued(1)")
        ' The upper bound requires at least two more main-browser scripts after jsQueued(1).
        Assert.InRange(first, 0, main.Count - 3)
        ' The held scripts come first in the order sent: jsQueued(1), then jsQueued(2) wrapped in
        ' an _e.exec function by executeCodeAfterRender, and only then the debug flag.
        Assert.Contains("_e.exec(function() {", main(first + 1))
        Assert.Contains("jsQueued(2)", main(first + 1))
        Assert.Equal("window._euidebug = false;", main(first + 2))
        ' executeJavaScriptWaitBrowser sends to the wait browser only, never to the main one.
        Assert.Contains("wait: jsWait()", lines)
        Assert.DoesNotContain("jsWait()", main)
        ' Here there is no wait browser: the script is dropped.
        Assert.DoesNotContain("jsNoWait()", Sent(Sub() TestApp.WebUI.executeJavaScriptWaitBrowser("jsNoWait()")))
    End Sub

    <Fact>
    Public Sub DevToolsWhenAllowedStartChromeWithThePagesDevToolsFrontEnd()
        ' chrome.exe is echo here: it prints the arguments it is started with.
        Dim bin = IO.Path.Combine(IO.Path.GetTempPath(), "JsChrome")
        IO.Directory.CreateDirectory(bin)
        ' echo copied as chrome.exe and put first on PATH makes the launch print its arguments.
        ' The child started next inherits this PATH from the test's environment.
        IO.File.Copy("/bin/echo", IO.Path.Combine(bin, "chrome.exe"), True)
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & IO.Path.PathSeparator & path)
        Dim lines As String()
        Try
            lines = ChildOutput("JsDevTools")
        Finally
            ' PATH is restored and the folder deleted even if the child fails, so other tests see
            ' neither.
            Environment.SetEnvironmentVariable("PATH", path)
            IO.Directory.Delete(bin, True)
        End Try
        Dim launch = Assert.Single(lines, Function(l) l.StartsWith("--app="))
        ' The backreference \1 requires the ws address to use the same port as the front-end URL.
        Assert.Matches("^--app=http://localhost:(\d+)/devtools/inspector\.html\?ws=localhost:\1/devtools/page/\w+ --user-data-dir=\S+debugger_cache$", launch)
    End Sub

    ''' <summary>In the child app: its settings, and what it does once its start page has loaded.</summary>
    Friend Shared Sub Child(mode As String, settings As EUIAppSettings)
        ' The wait spinner on page transitions gives the JsQueue child a wait browser, which
        ' ChildSteps finds by its address. The other mode only turns dev tools on.
        If mode = "JsQueue" Then
            settings.startPage = "jsqueue.html"
            settings.showWaitSpinnerOnPageTransition = True
        Else
            settings.allowDevTools = True
        End If
        ' Child returns before ChildApp.Run builds and runs the form. The background thread
        ' therefore waits for a page load, and it cannot keep the process alive by itself.
        Dim steps As New Thread(Sub() ChildSteps(mode)) With {.IsBackground = True}
        steps.Start()
    End Sub

    Private Shared Sub ChildSteps(mode As String)
        ' The thread starts only once any page has recorded OnLoadEnd, waiting with a limit of 60.
        TestApp.WaitFor(Function() TestApp.Recorded().Any(Function(c) c.EndsWith(".OnLoadEnd")), 60)
        Dim form = g_HostForm
        ' Controls are read on the UI thread through Invoke. browsers(0) is taken as the main
        ' browser.
        Dim browsers = CType(form.Invoke(Function() form.Controls.OfType(Of ChromiumWebBrowser)().ToList()), List(Of ChromiumWebBrowser))
        If mode = "JsQueue" Then
            Dim wait = browsers.Single(Function(b) b.Address.Contains("wait"))
            ' jsWait is sent only once the wait browser can run scripts in its main frame.
            TestApp.WaitFor(Function() wait.CanExecuteJavascriptInMainFrame)
            g_WebUI.executeJavaScriptWaitBrowser("jsWait()")
            For Each b In {browsers(0), wait}
                For Each s In b.ExecutedScripts
                    Console.WriteLine(If(b Is wait, "wait: ", "main: ") & s.Replace(vbLf, " "))
                Next
            Next
        Else
            ' The debug browser is fetched before ShowDevTools. The thread then waits until that
            ' control reports it is not visible.
            Dim debug = g_WebUI.getHeadlessDebugBrowser()
            g_WebUI.ShowDevTools()
            TestApp.WaitFor(Function() Not CBool(form.Invoke(Function() debug.Visible)))
        End If
        ' Closing the form ends form.Run, so the child exits and the test's Output call returns.
        form.Invoke(New Action(AddressOf form.Close))
    End Sub
End Class

Public Class JsPage
    Inherits RecordingPage
    Public Overrides Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        MyBase.OnLoadStart(webui, queryStringParams)
        ' This message is queued while loading and sent once the load has ended, which the console
        ' test checks.
        webui.addPendingConsoleMsg("queued by JsPage", ConsoleMsg.eui_Info)
    End Sub
    Public Overrides Sub HandleCustomEvent(eventName As String, args As Object)
        ' The page records before the app, giving the order the event test expects.
        TestApp.Record($"JsPage.HandleCustomEvent {eventName}")
    End Sub
End Class

Public Class JsApp
    Inherits EuiApp
    Public Overrides Sub HandleCustomEvent(eventName As String, args As Object)
        TestApp.Record($"JsApp.HandleCustomEvent {eventName}")
    End Sub
End Class

''' <summary>
''' Page for jsbind.html; its class name is bound from the page as both JsBind and _JsBind.
''' </summary>
Public Class JsBind
    Inherits RecordingPage
End Class

''' <summary>Child app JsQueue's start page: it sends scripts before its page can run any.</summary>
Public Class JsQueue
    Inherits RecordingPage
    Public Overrides Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        MyBase.OnLoadStart(webui, queryStringParams)
        ' Both scripts are sent before the page can run any. The test expects them held and then
        ' sent first, in this order.
        webui.executeJavaScript("jsQueued(1)")
        webui.executeCodeAfterRender("jsQueued(2)")
    End Sub
End Class

''' <summary>
''' Its name, with an underscore prefix, is one the binding test expects to bind.
''' </summary>
Public Class JsInclude
    Inherits BaseIncludeHandler
End Class

''' <summary>
''' Bound from the page as _JsModal. After navigating away, JsModal is expected to be unbound.
''' </summary>
Public Class JsModal
    Inherits PlainModal
End Class
