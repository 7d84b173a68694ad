Imports System.Text.RegularExpressions

''' <summary>Pages composed by SchemeCLR as the browser asks for them (pages/pg_*.html, handlers in PageHandlers.Pg.vb).</summary>
<Collection("app")>
Public Class PageTests
    ''' <summary>
    ''' Blocks on the async source read, so each call returns the page as the browser holds it at
    ''' that moment.
    ''' </summary>
    Private Shared Function Doc() As String
        Return TestApp.Browser().GetBrowser().MainFrame.GetSourceAsync().Result
    End Function

    <Fact>
    Public Sub ThePageHandlerIsTheClassNamedLikeThePageTheOneInTheQueryOrTheDefault()
        ' The handler is picked by the page name pg_handler, and the query "id=3" reaches both the
        ' page and the master.
        TestApp.Navigate("clr://html/pg_handler?id=3", "Pg_Handler")
        Assert.Contains("Pg handler page", Doc())
        Assert.Contains("Pg_Handler.OnLoadStart id=3", TestApp.Recorded())
        Assert.Contains("Master.OnLoadStart id=3", TestApp.Recorded())

        ' The handler query names Pg_Other, which overrides the name-based choice. The first three
        ' records show the order of leaving and entering: master close, old page close, then the
        ' new page's load.
        TestApp.Navigate("pg_handler.html?handler=Pg_Other", "Pg_Other")
        Assert.Equal({"Master.CloseDown", "Pg_Handler.CloseDown", "Pg_Other.OnLoadStart handler=Pg_Other"}, TestApp.Recorded().Take(3))

        TestApp.Clear()
        ' pg_frag.html has no class named after it, so the library warns in the console and falls
        ' back to DefaultPageHandler. The previous page's CloseDown is still recorded.
        TestApp.WebUI.GoToPage("pg_frag.html")
        Assert.True(TestApp.WaitFor(Function() TestApp.Browser().ExecutedScripts.Any(Function(s) s.StartsWith("console.warn(""No page handler found for pg_frag."))))
        Assert.IsType(Of DefaultPageHandler)(TestApp.WebUI.ActiveHandler)
        Assert.Contains("Pg_Other.CloseDown", TestApp.Recorded())

        For Each url In {"https://clr/html/pg_handler.html", "http://eui/html/pg_handler.html"}
            Assert.Contains("Pg handler page", TestApp.Browser().Fetch(url).Text)
        Next
    End Sub

    <Fact>
    Public Sub PagesAreMergedIntoTheirMasterAndOnlyPagesWithOneStartIt()
        TestApp.Navigate("pg_explicit.html", "Pg_Explicit")
        ' The head must hold jquery, then eui.js, then the layout's title, and end with the page's
        ' own css. The body must be the layout's markup with the page's main content nested inside
        ' the layout's main zone.
        Assert.Matches("(?s)<head><script type='text/javascript' src='http://dll/jquery-3.5.0.min.js'></script>\s*<script type='text/javascript' src='http://dll/eui.js'></script>\s*<title>Pg layout</title>.*href=""app://html/pg_explicit.css"">\s*</head>" &
                       "\s*<body><header>Pg layout header</header><div data-content-id=""main"" data-main-content=""true"">.*system-warning-strip.*Pg layout top<div data-content-id=""main"">.*Pg explicit body", Doc())

        TestApp.Navigate("pg_bare.html", "Pg_Bare")
        ' pg_bare starts without injection, and no master OnLoadStart is recorded for it.
        Assert.StartsWith("<jalsarix-no-inject>", Doc())
        Assert.DoesNotContain(TestApp.Recorded(), Function(c) c.StartsWith("Master.OnLoadStart"))

        TestApp.Navigate("pg_handler.html", "Pg_Handler")
        ' Leaving pg_bare records no Master.CloseDown, because the master was never started there.
        ' Entering pg_handler starts the master again.
        Assert.DoesNotContain("Master.CloseDown", TestApp.Recorded())
        Assert.Contains(TestApp.Recorded(), Function(c) c.StartsWith("Master.OnLoadStart"))
        ' The default master wraps the page: titlebar element first, then the main-content div
        ' holding the page's main zone.
        Assert.Matches("(?s)<jalsarix-titlebar class=""eui-master-page-element"">.*<div class=""main-content eui-main-content"" data-content-id=""main"" data-main-content=""true"">.*<div data-content-id=""main"">\s*<h1>Pg handler page", Doc())
    End Sub

    <Fact>
    Public Sub PageContentForAnotherZoneShowsInThatZoneOnly()
        TestApp.Navigate("pg_explicit.html", "Pg_Explicit")
        ' Content marked for the "side" zone lands in the layout's aside, and Single proves it is
        ' not also copied into the main zone.
        Assert.Contains("<aside data-content-id=""side""><div data-content-id=""side"">Pg explicit side</div></aside>", Doc())
        Assert.Single(Regex.Matches(Doc(), "Pg explicit side"))
    End Sub

    <Fact>
    Public Sub TheLibraryIsInjectedIntoHeadAndBodyAndMacrosAreReplaced()
        TestApp.Navigate("pg_macros.html", "Pg_Macros")
        Dim web = TestApp.WebUI
        ' Library scripts, styles and the master's inline css are injected into the master's head
        ' in this order. The body opens with the global dimmer.
        Assert.Matches("(?s)<head class=""eui-master-page-element""><script type='text/javascript' src='http://dll/jquery-3.5.0.min.js'></script>\s*" &
                       "<link rel='stylesheet' type='text/css' href='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.6/semantic.min.css'>.*http://dll/eui.js.*<style>html, body \{ overflow: hidden; \}.*" &
                       "document.title.*system-warning-strip.ui.message.*\.eui-titlebar a \{ padding: 0 12px; line-height: 40px; cursor: pointer; \}.*--window-background.*</head>\s*<body><div id=""eui-global-dimmer""", Doc())
        ' The size macros are replaced with the WebUI's fixed target resolution fields.
        Assert.Contains($"Pg size {web._targetFixedResolutionWidth}x{web._targetFixedResolutionHeight}", Doc())
        Assert.Contains("<img src=""app://html/pg_logo.png"">", Doc())
    End Sub

    <Fact>
    Public Sub TemplateAttributesPreComposeAndDynamicTagsAndThePageScriptAreApplied()
        ' Counts the scripts already executed, so the waits below look only at scripts sent after
        ' this navigation.
        Dim sent = TestApp.Browser().ExecutedScripts.Count
        TestApp.Navigate("pg_attrs.html", "Pg_Attrs")
        Dim web = TestApp.WebUI
        ' pg_attrs.html sets full screen, no history, disabled navigation and no UI framework
        ' through its template attributes.
        Assert.True(web.page_attribute_fullscreen AndAlso Not web.page_attribute_add_to_history AndAlso web.page_attribute_disable_nav AndAlso web._noUIFramework)
        ' The full-screen page sets its content's top to 0 (not a read of the top).
        Assert.True(TestApp.WaitFor(Function() TestApp.Browser().ExecutedScripts.Skip(sent).Contains("jQuery("".eui-main-content"").each((i, e) => e.style.setProperty(""top"", ""0"", ""important""));")))
        ' A second script, which sets "0px" on some other selector, is also expected.
        Assert.True(TestApp.WaitFor(Function() TestApp.Browser().ExecutedScripts.Skip(sent).Any(Function(s) s.Contains(".each((i, e) => e.style.setProperty(""top"", ""0px"", ""important""));"))))
        Dim page = Doc()
        Assert.Contains("<link rel='stylesheet' type='text/css' href='http://dll/empty.css'>", page)
        Assert.Contains("<script type='module' src='app://html/pg_attrs.js'></script></head>", page)
        ' The default background image is applied on the body, because Pg_Attrs has no
        ' ICustomPageBackground.
        Assert.Contains("<body style="";background-image:url('exe://pg_bg.png')"">", page)
        Assert.Contains("<div class=""pg-wrap"" data-content-id=""main"">", page)
        ' Where keeps only the precompose entries. Their order shows the inner or first element
        ' precomposed with one attribute before the one with two.
        Assert.Equal({"Pg_Attrs.precompose kind", "Pg_Attrs.precompose size,kind"}, TestApp.Recorded().Where(Function(c) c.Contains("precompose")))
        Assert.Contains("<au-precompose-list size=""2"" kind=""veg""><b>Pg precomposed 2</b>", page)
        Assert.Contains("<eui-dynamic name=""pgclock"">Pg dynamic pgclock</eui-dynamic>", page)
        Assert.Contains("<au-pg-greeting who=""you"">Pg hello you</au-pg-greeting>", page)
        ' Restoring a default page keeps the full-screen and history flags from leaking into the
        ' tests that run after this one.
        TestApp.Navigate("pg_handler.html", "Pg_Handler") ' leaves a page with the default attributes
    End Sub

    <Fact>
    Public Sub IncludesBringTheirMarkupHandlerAndWrappedScript()
        TestApp.Navigate("pg_includes.html", "Pg_Includes")
        Dim page = Doc()
        ' An include's script is wrapped in a block with _args parsed from JSON and _thisInclude
        ' set to its key. The query value n=2 appears as 2.0 in the JSON.
        Assert.Contains("<p>Pg include body</p>" & vbLf & "<script>{" & vbLf & "let _args = JSON.parse('{""n"":2.0}'); let _thisInclude = 'pg1?n=2';console.log('pg inc script');", page)
        Assert.Contains("<p>Pg widget body</p>" & vbLf & "<script>{" & vbLf & "let _args = {}; let _thisInclude = 'app://html/includes/pg_widget.html';", page)
        Assert.Contains("<div data-include=""app://html/pg_frag.html""><p>Pg fragment body</p>", page)
        Assert.Contains("Pg_Inc.OnLoadStart color=red,size=3 n=2", TestApp.Recorded())
        Assert.Contains("Pg_Widget.OnLoadStart  ", TestApp.Recorded())
        ' Include handlers are keyed by their data key ("pg1?n=2") or, without one, by their url;
        ' OrderBy makes the comparison independent of insertion order.
        Assert.Equal({"app://html/includes/pg_widget.html", "pg1?n=2"}, TestApp.WebUI._dicIncludeHandlers.Keys.OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub PageModalsMoveToTheTopOfTheBodyAndTheirClassesAreKept()
        TestApp.Navigate("pg_modals.html", "Pg_Modals")
        Dim page = Doc()
        ' Both modals are moved to the start of the body, with their attributes kept and
        ' eui-skip-modal added. Single proves the dialog is not also left at its original spot.
        Assert.Contains("<body><eui-modal ipagemodal=""dlg/pg_dlg"" src=""app://html/pg_dlg.html"" esc eui-skip-modal=""1""><p>Pg dialog</p><script src='app://html/pg_dlg.js'></script></eui-modal><eui-modal ipagemodal=""pg_note""", page)
        Assert.Single(Regex.Matches(page, "Pg dialog"))
        Dim modals = TestApp.WebUI._dicPageModals
        ' The dialog's class is instantiated as its IPageModal, and the esc attribute maps to
        ' AllowUserCancelWithESC. pg_note has no class, so its handler is Nothing.
        Assert.IsType(Of Pg_Dlg)(modals("dlg/pg_dlg").IPageModal)
        Assert.True(modals("dlg/pg_dlg").AllowUserCancelWithESC)
        Assert.Null(modals("pg_note").IPageModal)

        TestApp.Navigate("pg_handler.html", "Pg_Handler")
        Assert.Contains("Pg_Dlg.OnHostPageCloseDown", TestApp.Recorded())
        TestApp.Navigate("pg_nobody.html?handler=Pg_Bare", "Pg_Bare") ' no master, no body: the modal goes to the top
        Assert.StartsWith("<eui-modal ipagemodal=""pg_note"" eui-skip-modal=""1""><p>Pg bodiless note</p>", Doc())
    End Sub

    <Fact>
    Public Sub TheTitleBarAndTheBackgroundComeFromThePage()
        ' The master handler is saved and restored in Finally, so a failed assert cannot leave the
        ' shared WebUI without its master for later tests.
        Dim web = TestApp.WebUI, master = web.masterPageHandler
        Try
            TestApp.Navigate("pg_chrome.html", "Pg_Chrome")
            Assert.Contains($".eui-titlebar {{ width: {web._targetFixedResolutionWidth}px; background: navy; }}", Doc())
            Assert.Contains("<div class=""eui-nc""><b>Pg NC</b></div>", Doc())
            Assert.Contains("<body style="";background-image:url('app://html/pg_sky.png');", Doc())

            ' With no master, the generic page gets the library's default titlebar rules: the nc
            ' area is hidden, width-capped, and the bar is 40px high.
            web.masterPageHandler = Nothing
            TestApp.Navigate("pg_generic.html", "Pg_Generic")
            Assert.Contains(".eui-titlebar .eui-nc { display: none }", Doc())
            Assert.Contains($".eui-titlebar .eui-nc {{ max-width: {web._targetFixedResolutionWidth}px !important; }}", Doc())
            Assert.Contains(".eui-titlebar { height: 40px !important; }", Doc())
        Finally
            web.masterPageHandler = master
        End Try
    End Sub

    <Fact>
    Public Sub ABackgroundURLOfNothingRevertsToTheDefault()
        TestApp.Navigate("pg_nobg.html", "Pg_NoBg")
        Assert.Contains("<body style="";background-image:url('exe://pg_bg.png')"">", Doc())
    End Sub

    <Fact>
    Public Sub AMissingPageShowsNotFound()
        ' Form() is called before navigating, presumably so a window exists for the Page Not Found
        ' box that the wait looks for among Application.OpenForms.
        TestApp.Form()
        TestApp.WebUI.GoToPage("pg_missing.html")
        Dim box As Form = Nothing
        Assert.True(TestApp.WaitFor(Function()
                                        box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Page Not Found")
                                        Return box IsNot Nothing
                                    End Function))
        ' Closing runs through Invoke on the form's own thread. Only after the box closes does the
        ' browser land on the missing page, with an empty main zone.
        box.Invoke(Sub() box.Close())
        Assert.True(TestApp.WaitFor(Function() TestApp.Browser().Address.EndsWith("pg_missing.html")))
        Assert.Contains("<div data-content-id=""main""></div>", Doc())
        ' The tmp scheme answers the missing page with empty text rather than Nothing.
        Assert.Equal("", TestApp.Browser().Fetch("tmp://pg_missing.html").Text)
    End Sub

    <Fact>
    Public Sub ResourceBytesAreAsLongAsTheResource()
        Dim entry = GetType(PageTests).Assembly, library = GetType(WebUI).Assembly
        ' Compares resource helper byte counts against the raw manifest stream lengths, for an
        ' entry-assembly resource and a library resource.
        Assert.Equal(entry.GetManifestResourceStream("JalsaRix.Tests.pg_frag.html").Length, Utils.GetResourceAsByteArray("pg_frag.html").Length)
        Assert.Equal(library.GetManifestResourceStream("JalsaRix.empty.js").Length, Utils.readResourceAsBytesLocal("empty.js").Length)
        Dim text = Task.Run(Function() Utils.readTextResourceSimple(entry, "pg_frag.html"))
        Assert.True(text.Wait(10000)) ' a failed read waits on a message box
        Assert.Contains("Pg fragment body", text.Result)
    End Sub
End Class
