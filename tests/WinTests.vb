Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports CefSharp
Imports CefSharp.WinForms

''' <summary>
''' Window size and resolution steps, window buttons, saved placement, the sentinels, timers and
''' loops, on the 1920x1080 Xvfb screen (no window manager: a maximized form keeps its bounds).
''' </summary>
<Collection("app")>
Public Class WinTests

    <Fact>
    Public Sub CtrlPlusMinusAndCtrlWheelStepThroughTheSizes()
        Win("expand")
        Dim changes = RezChanges(Sub()
                                     Dim before = TestApp.Browser().ExecutedScripts.Count
                                     ' Where the decimal separator is a comma, the scripts still get numbers.
                                     Dim culture = Thread.CurrentThread.CurrentCulture
                                     Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                                     Try
                                         Key(Keys.OemMinus)
                                     Finally
                                         Thread.CurrentThread.CurrentCulture = culture
                                     End Try
                                     Assert.Equal(New Rectangle(160, 90, 1600, 900), Bounds())
                                     Dim sent = String.Join(vbLf, TestApp.Browser().ExecutedScripts.Skip(before))
                                     Assert.Contains("eui_rez_changed", sent)
                                     Assert.Contains("jQuery(""body"").css(""zoom"",""0.8333", sent)
                                     Assert.Contains("_e.UIScale = 1; _e.zoomDelta = 0.8333", sent)
                                     Assert.Contains("toastr['info']('1600 x 900')", sent)
                                     Key(Keys.Oemplus)
                                     Assert.Equal(New Rectangle(0, 0, 1920, 1080), Bounds())
                                     ' Ctrl+wheel (Ctrl is seen by the Chromium window's subclass on Windows) goes two
                                     ' steps: eui.js hands a notch down (DOM deltaY 100) on as MouseWheel(0, -1, 100).
                                     Assert.Contains("window.addEventListener('wheel', e => _webUI.MouseWheel(-Math.sign(e.deltaX), -Math.sign(e.deltaY), Math.abs(e.deltaY || e.deltaX))", TestApp.Browser().Fetch("http://dll/eui.js").Text)
                                     TestApp.WebUI._ctrlKeyDown = True
                                     TestApp.WebUI.MouseWheel(0, -1, 100)
                                     TestApp.WebUI._ctrlKeyDown = False
                                     Assert.Equal(New Size(1366, 768), Bounds().Size)
                                 End Sub)
        Assert.Equal({"1600x900 0.833", "1920x1080 1", "1366x768 0.711"}, changes)
    End Sub

    <Fact>
    Public Sub SetUIResolutionAppliesAnEntryOfTheListAndSkipsAnIndexOutsideIt()
        Win("expand")
        Dim changes = RezChanges(Sub()
                                     TestApp.WebUI.SetUIResolution(2)
                                     TestApp.WebUI.SetUIResolution(TestApp.WebUI.GetSupportedUIResolutions().Count)
                                 End Sub)
        Assert.Equal(New Rectangle(160, 90, 1600, 900), Bounds())
        Assert.Equal({"1600x900 0.833"}, changes)
    End Sub

    <Fact>
    Public Sub WindowButtonsCtrl0AndResizeEnd()
        Dim before = TestApp.Browser().ExecutedScripts.Count
        Win("shrink")
        Assert.Equal(New Rectangle(320, 180, 1280, 720), Bounds())
        Assert.Contains("jQuery("".eui-win-shrink"").css(""display"",""none"");", TestApp.Browser().ExecutedScripts.Skip(before))
        Win("expand")
        Assert.Equal(New Rectangle(0, 0, 1920, 1080), Bounds())
        Win("shrink")
        OnUI(Sub() TestApp.Form().Location = New Point(100, 50))
        Win("full")
        Assert.Equal(New Size(1920, 1080), TestApp.OnUI(Function() TestApp.Browser().Size))
        Win("restore")
        Assert.Equal(New Rectangle(100, 50, 1280, 720), Bounds())
        ' Ctrl+0: the target size, the maximized 1920x1080 entry on this screen.
        Key(Keys.D0)
        Assert.Equal(New Size(1920, 1080), TestApp.OnUI(Function() TestApp.Browser().Size))
        ' A restore with no size saved: one below the largest windowed size.
        Win("restore")
        Assert.Equal(New Rectangle(160, 90, 1600, 900), Bounds())
        ' The end of a resize by hand puts the form back to its entry's size.
        OnUI(Sub() TestApp.Form().Size = New Size(1500, 800))
        TestApp.WebUI.findBestRezFit()
        Assert.True(TestApp.WaitFor(Function() Bounds() = New Rectangle(160, 90, 1600, 900)))
        before = TestApp.Browser().ExecutedScripts.Count
        Win("min")
        Assert.Contains(TestApp.Browser().ExecutedScripts.Skip(before), Function(s) s.Contains("eui_os_form_minimize"))
    End Sub

    <Fact>
    Public Sub TimersLoopsAndDeferredCallsReachTheHandler()
        TestApp.Navigate("winloop.html", "WinLoop")
        Dim sent = TestApp.Browser().ExecutedScripts
        Assert.Contains("_e.gameLoop30.start()", sent)
        Assert.DoesNotContain("_e.gameLoop60.start()", sent)
        Assert.Contains(sent, Function(s) s.Contains("_webUI.RequestAnimationFrame(timeStamp)"))
        TestApp.WebUI.gameLoop30(33)
        TestApp.WebUI.RequestAnimationFrame(1000)
        Assert.Equal({"loop30 33", "raf 1000"}, TestApp.Recorded().Where(Function(c) c.StartsWith("loop30") OrElse c.StartsWith("raf")))
        Assert.Contains("_e.gameLoop30Update(33);", TestApp.Browser().ExecutedScripts)

        ' Each tick of Timer1 reaches TimerTick once, with the time since the previous one, also
        ' when the timer is activated again for a new interval.
        Assert.True(TestApp.WebUI.ActivateTimer(200))
        Assert.True(TestApp.WebUI.ActivateTimer(50))
        Assert.True(TestApp.WaitFor(Function() WinLoop.Ticks.Count >= 5))
        OnUI(Sub() TestApp.WebUI.DisableTimer())
        Dim ticks = WinLoop.Ticks.ToArray()
        Assert.InRange(ticks.Length, 5, 20)
        Assert.All(ticks.Skip(1), Sub(t) Assert.InRange(t, 25, 500))
        Thread.Sleep(200)
        Assert.Equal(ticks.Length, WinLoop.Ticks.Count)

        ' execDefer waits off the UI thread, then runs the delegate on it.
        Dim clock = Stopwatch.StartNew()
        Dim ran As String = Nothing
        TestApp.WebUI.execDefer(Sub(a) ran = $"{a} {Not TestApp.Form().InvokeRequired} {clock.ElapsedMilliseconds >= 400}", 400, "later")
        TestApp.OnUI(Function() 0)
        Assert.InRange(clock.ElapsedMilliseconds, 0, 300)
        Assert.True(TestApp.WaitFor(Function() ran IsNot Nothing))
        Assert.Equal("later True True", ran)
    End Sub

    <Fact>
    Public Sub FirstRunFitsTheScreenAndTheNextRunRestoresSizeAndPlace()
        Dim home = NewFolder()
        Assert.Equal({"list 0:1920x1080 max, 1:1920x1080, 2:1600x900, 3:1366x768, 4:1280x720", "at 0,0 page 1920x1080", "at 160,90 page 1600x900"},
                     RunChild(home, "WinPlace", "move"))
        Assert.Equal("at 50,60 page 1600x900", RunChild(home, "WinPlace", "keep")(1))
        ' On a screen that holds only the smallest size, a restore with no size saved stays on it,
        ' and the next run starts on it.
        Dim small = NewFolder(), smallScreen = "-a -s ""-screen 0 1280x720x24 -noreset"" mono"
        Assert.Equal({"list 0:1280x720 max, 1:1280x720", "at 0,0 page 1280x720", "at 0,0 page 1280x720"}, RunChild(small, "WinPlace", "move", "xvfb-run", smallScreen))
        Assert.Equal("at 50,60 page 1280x720", RunChild(small, "WinPlace", "keep", "xvfb-run", smallScreen)(1))
    End Sub

    <Fact>
    Public Sub ClearRequestOrAbnormalEndCleansSettingsAndCache()
        Dim home = NewFolder()
        RunChild(home, "WinPlace", "clear")
        Assert.Equal("at 0,0 page 1920x1080", RunChild(home, "WinPlace", "move")(1))
        ' A run that did not end normally leaves the launch sentinel.
        Dim root = Path.Combine(home, ".local", "share", "TelbenorUnlimited", "JalsaRix.Tests")
        File.WriteAllText(Path.Combine(root, "launched.dat"), "")
        Directory.CreateDirectory(Path.Combine(root, "cache"))
        File.WriteAllText(Path.Combine(root, "cache", "entry"), "")
        Assert.Equal("at 0,0 page 1920x1080", RunChild(home, "WinPlace", "keep")(1))
        Assert.False(File.Exists(Path.Combine(root, "cache", "entry")))
    End Sub

    <Fact>
    Public Sub WithoutAutoScaleTheFormKeepsItsMinimumRefitsTheContentAndTheNextRunRestoresSizeAndPlace()
        Dim home = NewFolder()
        Assert.Equal({"min 1400x800 Sizable", "refit 1 1500x900 True"}, RunChild(home, "WinNoScale", "move"))
        Assert.Equal({"min 1400x800 FixedDialog", "at 50,60 1500x900"}, RunChild(home, "WinNoScale", "keep"))
    End Sub

    <Fact>
    Public Sub ATargetTheScreenCannotHoldEndsTheApp()
        Dim lines = RunChild(NewFolder(), "WinTiny", Nothing, "xvfb-run", "-a -s ""-screen 0 1024x768x24 -noreset"" mono")
        Assert.Equal({"box Resolution 1920 x 1080 (1080p) is not supported on this PC"}, lines)
    End Sub

#Region "Helpers"

    ''' <summary>Runs code and returns the RezChanged events it raised, as "WxH zoom".</summary>
    Private Shared Function RezChanges(code As Action) As List(Of String)
        Dim changes As New List(Of String)
        Dim handler As New WebUI.RezChangedEventHandler(Sub(w, h, zoom, delta) changes.Add($"{w}x{h} {zoom.ToString("0.###", Globalization.CultureInfo.InvariantCulture)}"))
        AddHandler TestApp.WebUI.RezChanged, handler
        Try
            code()
        Finally
            RemoveHandler TestApp.WebUI.RezChanged, handler
        End Try
        Return changes
    End Function

    Private Shared Sub OnUI(action As Action)
        TestApp.OnUI(Function()
                         action()
                         Return 0
                     End Function)
    End Sub

    Private Shared Function Bounds() As Rectangle
        Return TestApp.OnUI(Function() TestApp.Form().Bounds)
    End Function

    ''' <summary>A key as the browser hands it on at key-up, Ctrl held.</summary>
    Private Shared Sub Key(code As Keys)
        Dim b = TestApp.Browser()
        TestApp.WebUI.OnKeyEvent(b, b.GetBrowser(), KeyType.KeyUp, code, 0, CefEventFlags.ControlDown, False)
    End Sub

    ''' <summary>A window button, as the page's _api.win(cmd) presses it; returns once it has run.</summary>
    Private Shared Sub Win(cmd As String)
        TestApp.Form()
        g_API.win(cmd)
        TestApp.OnUI(Function() 0)
    End Sub

    ''' <summary>Runs a child app of these tests with its own HOME; returns the lines it printed for them.</summary>
    Private Shared Function RunChild(home As String, mode As String, Optional action As String = Nothing, Optional command As String = "mono", Optional prefix As String = "") As String()
        Using p = ChildApp.StartIn(home, command, $"{prefix} {ChildApp.Arguments(mode)} {action}")
            Dim output = ChildApp.Output(p)
            Assert.Equal(0, p.ExitCode)
            Return output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("win:")).Select(Function(l) l.Substring(4).TrimEnd()).ToArray()
        End Using
    End Function

    ''' <summary>In the child app (ChildApp.Run): the settings and steps of each mode.</summary>
    Friend Shared Sub Child(mode As String, settings As EUIAppSettings, args As String())
        If mode = "WinNoScale" Then
            settings.autoScaleUI = False
            settings.allowResizeInNonScaledMode = True
            settings.min_width_when_not_auto_scaled = 1400
            settings.min_height_when_not_auto_scaled = 800
        End If
        Dim steps As New Thread(Sub() ChildSteps(mode, If(args.Length > 0, args(0), ""))) With {.IsBackground = True}
        steps.Start()
    End Sub

    Private Shared Sub ChildSteps(mode As String, action As String)
        If mode = "WinTiny" Then
            ' Reads and closes the message box the app shows before it ends.
            While True
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToArray()
                    Console.WriteLine("win:box " & box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box).ToString())
                    box.BeginInvoke(Sub() box.Close())
                    Return
                Next
                Thread.Sleep(100)
            End While
        End If
        TestApp.WaitFor(Function() g_WebUI IsNot Nothing AndAlso g_WebUI._initialFormActivateComplete AndAlso TestApp.Recorded().Contains("Start.OnLoadEnd"), 60)
        Dim form = g_HostForm
        Dim onForm = Function(code As Func(Of Object)) form.Invoke(code)
        Dim browser = CType(onForm(Function() form.Controls.OfType(Of ChromiumWebBrowser)().First()), ChromiumWebBrowser)
        ' Mono draws the border a second run's FixedSingle asks for, so the page's size is read.
        Dim say = Sub() Console.WriteLine("win:at " & onForm(Function() $"{form.Left},{form.Top} page {browser.Width}x{browser.Height}").ToString())
        If mode = "WinNoScale" Then
            Console.WriteLine("win:min " & onForm(Function() $"{form.MinimumSize.Width}x{form.MinimumSize.Height} {form.FormBorderStyle}").ToString())
            If action = "keep" Then
                Console.WriteLine("win:at " & onForm(Function() $"{form.Left},{form.Top} {form.Width}x{form.Height}").ToString())
            Else
                Dim fits = Function() browser.ExecutedScripts.Where(Function(s) s.Contains("$('.main-content').css('height', htpx)")).Count()
                Dim before = fits()
                form.Invoke(New Action(Sub() form.Size = New Size(1500, 900)))
                TestApp.WaitFor(Function() fits() > before, 5)
                Console.WriteLine("win:refit " & onForm(Function() $"{fits() - before} {form.Width}x{form.Height} {browser.Size = form.ClientSize}").ToString())
            End If
        Else
            Console.WriteLine("win:list " & String.Join(", ", g_WebUI.GetSupportedUIResolutions().Select(Function(r) $"{r.index}:{r.w}x{r.h}{If(r.maximized, " max", "")}")))
            say()
            If action = "move" Then
                g_API.win("restore")
                say()
            ElseIf action = "clear" Then
                g_WebUI.clearSettingsAndCacheOnNextRestart()
            End If
        End If
        If action <> "keep" Then form.Invoke(New Action(Sub() form.Location = New Point(50, 60)))
        g_API.win("close")
    End Sub

#End Region
End Class

''' <summary>The page handler of winloop.html: asks for the 30 fps loop and animation frames, and counts timer ticks.</summary>
Public Class WinLoop
    Inherits RecordingPage
    Public Shared ReadOnly Ticks As New ConcurrentQueue(Of Integer)

    Public Overrides Sub TimerTick(webui As WebUI, elapsedMs As Integer)
        Ticks.Enqueue(elapsedMs)
    End Sub
    Public Overrides Function UseGameLoop30FPS(webui As WebUI) As Boolean
        Return True
    End Function
    Public Overrides Sub GameLoop30FPSCallback(webui As WebUI, delta As Double)
        TestApp.Record($"loop30 {delta}")
    End Sub
    Public Overrides Function UseRequestAnimationFrameCallback(webui As WebUI) As Boolean
        Return True
    End Function
    Public Overrides Sub RequestAnimationFrameCallback(webui As WebUI, timeStamp As Double, deltaMs As Integer)
        TestApp.Record($"raf {timeStamp}")
    End Sub
End Class
