Imports CefSharp

''' <summary>
''' The app of the "Nav" child (ChildApp): settings saved in one run and read in the next, the
''' please-wait overlay, the splash, the form's context menu, F12, and the close that
''' EuiApp.QueryUnload vetoes once. It prints what it sees, one "name=value" a line.
''' </summary>
Public Class NavChildApp
    Inherits EuiApp
    ''' <summary>
    ''' The first argument picks the scenario that Run plays and the extra settings that Setup
    ''' applies.
    ''' </summary>
    Private ReadOnly _step As String
    ''' <summary>
    ''' The full argument list is kept because the "refuse" step reads the external URL from
    ''' _args(1).
    ''' </summary>
    Private ReadOnly _args As String()
    ''' <summary>
    ''' This stays False until the first QueryUnload call, so exactly one close is refused.
    ''' </summary>
    Private _vetoed As Boolean

    ''' <summary>
    ''' Run starts on a background thread, so it never keeps the process alive. It first polls for
    ''' g_WebUI and a finished page load, so it does nothing until the window's page is up.
    ''' </summary>
    Public Shared Sub Setup(settings As EUIAppSettings, args As String())
        Dim app As New NavChildApp(args)
        settings.myApp = app
        Dim t As New Threading.Thread(Sub() app.Run()) With {.IsBackground = True}
        t.Start()
        settings.allowDevTools = True
        settings.showWaitSpinnerOnPageTransition = True
        ' The per-step settings work like this. "waitbg" gives wait pages a background image,
        ' "splash" and "plain" turn the startup logo on, and "plain" starts at navplain.html, a
        ' page served by a handler that is only an IPageHandler.
        If app._step = "waitbg" Then settings.waitBGImageURL = "exe://nav_bg.png"
        If app._step = "splash" OrElse app._step = "plain" Then settings.supressAUStartUpLogo = False
        If app._step = "plain" Then settings.startPage = "navplain.html"
    End Sub

    Private Sub New(args As String())
        ' The argument array must hold at least one element; an empty array throws here.
        _step = args(0)
        _args = args
    End Sub

    Public Overrides Sub ContextMenuClick(webui As WebUI, id As String)
        ' Each id that reaches the app is printed. The parent test expects "menu=NAV_ITEM" and
        ' rejects "menu=DEV_TOOLS".
        Console.WriteLine("menu=" & id)
    End Sub

    Public Overrides Function QueryUnload() As Boolean
        ' The first call returns True and refuses that close. Every later call returns False,
        ' which lets the app end.
        If _vetoed Then Return False
        _vetoed = True
        Return True
    End Function

    ''' <summary>Shows the form's context menu and clicks the item id with the mouse (xdotool), as the user would.</summary>
    Private Shared Sub ChooseMenuItem(webui As WebUI, id As String)
        Dim menu = webui.HostForm.ContextMenuStrip1
        ' The menu is shown at (20,20) on the form and the item is looked up by its Tag; First
        ' throws if no item has that id. The target point is 10 px in from the item's left edge at
        ' half its height, converted to screen coordinates for xdotool. For example, bounds X=0,
        ' Y=24, Height=22 give menu point (10,35).
        Dim at = OnUI(webui, Function()
                                 menu.Show(webui.HostForm, New Point(20, 20))
                                 Dim item = menu.Items.Cast(Of ToolStripItem)().First(Function(i) CStr(i.Tag) = id)
                                 Return menu.PointToScreen(New Point(item.Bounds.X + 10, item.Bounds.Y + item.Bounds.Height \ 2))
                             End Function)
        ' The native window id is read on the UI thread, like every control access in this class,
        ' and then passed to xwininfo.
        Dim handle = OnUI(webui, Function() menu.Handle)
        ' xdotool clicks on the display: first the menu is viewable there (5 s at most).
        TestApp.WaitFor(Function() LocalServersAndFolders.Run("xwininfo", $"-id {handle}").Contains("IsViewable"), 5)
        LocalServersAndFolders.Run("xdotool", $"mousemove {at.X} {at.Y} click 1")
    End Sub

    Private Shared Function OnUI(Of T)(webui As WebUI, code As Func(Of T)) As T
        ' Control.Invoke runs code synchronously on the form's thread and returns Object, which is
        ' cast back to T.
        Return CType(webui.HostForm.Invoke(code), T)
    End Function

    Private Sub Run()
        TestApp.WaitFor(Function() g_WebUI IsNot Nothing AndAlso g_WebUI.PageLoadComplete)
        Dim webui = g_WebUI
        Dim form = webui.HostForm
        ' In Windows Forms a lower child index is nearer the front. So "wait" means the wait
        ' browser covers the main browser, and "page" means it does not.
        Dim front = Function() OnUI(webui, Function() If(form.Controls.GetChildIndex(webui._browserWait) < form.Controls.GetChildIndex(webui.Browser), "wait", "page"))
        Select Case _step
            Case "save"
                ' This run writes a Boolean, an Integer and a String, then deletes the String key.
                ' The "read" run checks that the types come back and that the deleted key falls
                ' back to its default.
                webui.saveSetting("nav_flag", True)
                webui.saveSetting("Nav_Count", 5)
                webui.saveSetting("nav_gone", "x")
                webui.deleteSetting("nav_gone")
            Case "read"
                Dim flag = webui.getSetting("nav_flag", False)
                ' The type name is printed so the test can tell that a Boolean came back, not its
                ' text.
                Console.WriteLine($"flag={flag.GetType().Name}:{flag}")
                Console.WriteLine("count=" & webui.getSetting("Nav_Count", 0).ToString())
                Console.WriteLine("gone=" & webui.getSetting("nav_gone", "none").ToString())
            Case "refuse" ' args: an external http page
                ' The start page must be in front before leaving it. NavOne then has to be both
                ' loaded and in front before Veto is set. After the refusal, front shows whether
                ' the wait page stayed over the page that refused.
                TestApp.WaitFor(Function() front() = "page")
                webui.GoToPage("navone.html")
                TestApp.WaitFor(Function() TestApp.Recorded().Contains("NavOne.OnLoadEnd") AndAlso front() = "page")
                NavPage.Veto = True
                webui.GoToPage("navtwo.html")
                TestApp.WaitFor(Function() TestApp.Recorded().Contains("NavOne.QueryUnload"))
                Console.WriteLine("refused=" & front())
                NavPage.Veto = False
                webui.Nav(_args(1))
                ' This waits up to 10 s until the external page is the address, has loaded and is
                ' in front.
                TestApp.WaitFor(Function() webui.Browser.Address = _args(1) AndAlso webui.PageLoadComplete AndAlso front() = "page", 10)
                Console.WriteLine("external=" & front())
            Case "loading"
                Dim wait = webui._browserWait
                ' The wait page must be able to run script before a message is sent to it.
                TestApp.WaitFor(Function() wait.CanExecuteJavascriptInMainFrame)
                webui.updateLoadingMessage("Nav loading")
                ' The first line checks the wait page's source for the message element. The second
                ' checks that the exact jQuery update was run on the wait browser.
                Console.WriteLine("element=" & wait.GetBrowser().MainFrame.GetSourceAsync().Result.Contains("<div class=""eui-loading-msg"">"))
                Console.WriteLine("sent=" & wait.ExecutedScripts.Contains("jQuery("".eui-loading-msg"").html(""Nav loading"");"))
            Case "waitbg"
                Dim bg = "background-image: url('exe://nav_bg.png')"
                Console.WriteLine($"bg={webui._browserWait.GetBrowser().MainFrame.GetSourceAsync().Result.Contains(bg)} {webui._browserWait.Fetch("http://dll/wait_noscale.html").Text.Contains(bg)}")
            Case "splash" ' the splash stays 4.5 s unless a key on it lets the page show
                Dim splash = webui._browserSplash
                ' The stopwatch starts once intro(false) has been sent. Index 0 is the frontmost
                ' control.
                TestApp.WaitFor(Function() splash.ExecutedScripts.Contains("intro(false)"))
                Dim loaded = Diagnostics.Stopwatch.StartNew()
                TestApp.WaitFor(Function() OnUI(webui, Function() form.Controls.GetChildIndex(splash) = 0), 2)
                Console.WriteLine("in front=" & OnUI(webui, Function() form.Controls(0) Is splash))
                ' The click at (600,600) puts focus on the window, then space is pressed. Reaching
                ' the page within 3 s and under 4000 ms in total shows that the key ended the
                ' splash before its own 4.5 s.
                LocalServersAndFolders.Run("xdotool", "mousemove 600 600 click 1 key space")
                TestApp.WaitFor(Function() front() = "page" AndAlso Not OnUI(webui, Function() splash.Visible), 3)
                Console.WriteLine($"key shows={front()} {Not OnUI(webui, Function() splash.Visible)} {loaded.ElapsedMilliseconds < 4000}")
            Case "plain" ' a start page with a plain IPageHandler shows once the splash has had its time
                Dim splash = webui._browserSplash
                ' The 10 s limit is longer than the splash's own time, so no key is needed here.
                TestApp.WaitFor(Function() front() = "page" AndAlso Not OnUI(webui, Function() splash.Visible), 10)
                Console.WriteLine($"plain shows={front()} {Not OnUI(webui, Function() splash.Visible)}")
            Case "ui"
                ' The start page's own show comes first: it would otherwise cover the wait page.
                TestApp.WaitFor(Function() front() = "page")
                g_API.showPleaseWait()
                TestApp.WaitFor(Function() front() = "wait", 5)
                Console.WriteLine("shown=" & front())
                g_API.hidePleaseWait()
                TestApp.WaitFor(Function() front() = "page", 5)
                Console.WriteLine("hidden=" & front())

                webui.AddContextMenuItem("NAV_ITEM", "Nav item")
                ' Two items are expected after adding one, and one of them is DEV_TOOLS, which the
                ' loop below clicks.
                TestApp.WaitFor(Function() OnUI(webui, Function() form.ContextMenuStrip1.Items.Count = 2), 5)
                For Each id In {"NAV_ITEM", "DEV_TOOLS"}
                    ' The flag is reset before each click. For NAV_ITEM the wait ends at once,
                    ' since that item must not open dev tools. For DEV_TOOLS the wait lasts up to
                    ' 3 s for the flag to be set.
                    g_showedDevToolsForDebugger = False
                    ChooseMenuItem(webui, id)
                    TestApp.WaitFor(Function() g_showedDevToolsForDebugger OrElse id = "NAV_ITEM", 3)
                    Console.WriteLine($"devtools {id}={g_showedDevToolsForDebugger}")
                Next
                g_showedDevToolsForDebugger = False
                Dim b = webui.Browser
                ' F12 goes straight to the keyboard handler as a KeyUp, without xdotool, and the
                ' flag is read right after with no wait.
                b.KeyboardHandler.OnKeyEvent(b, b.GetBrowser(), KeyType.KeyUp, Keys.F12, Keys.F12, CefEventFlags.None, False)
                Console.WriteLine("devtools F12=" & g_showedDevToolsForDebugger)
                webui.ClearContextMenuItem("NAV_ITEM", "Nav item")
                TestApp.WaitFor(Function() OnUI(webui, Function() form.ContextMenuStrip1.Items.Count = 0), 5)
                Console.WriteLine("items=" & OnUI(webui, Function() form.ContextMenuStrip1.Items.Count))
        End Select
        ' The first close is refused by QueryUnload, the second ends the app.
        OnUI(webui, Function()
                        ' Close runs inside Invoke, so the refused close has been handled before
                        ' Visible is read below.
                        form.Close()
                        Return True
                    End Function)
        Console.WriteLine("open after veto=" & OnUI(webui, Function() form.Visible))
        ' BeginInvoke queues the second close without waiting for it, because that close ends the
        ' app.
        form.BeginInvoke(New MethodInvoker(AddressOf form.Close))
    End Sub
End Class
