Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>The app's page while the scraper works: an IScraper that saves a download when SaveAs is set.</summary>
Public Class ScrScrape
    Inherits RecordingPage
    Implements IScraper
    ''' <summary>
    ''' Shared rather than per instance, so a test sets it without holding the page handler, and
    ''' each download reads it afresh; Nothing makes the handler decline the next download.
    ''' </summary>
    Public Shared SaveAs As String

    Public Sub PageLoadComplete(url As String) Implements IScraper.PageLoadComplete
        TestApp.Record("ScrScrape.PageLoadComplete " & url)
    End Sub
    ''' <summary>
    ''' Hands SaveAs back as the target file and agrees only when it is set, so with SaveAs Nothing
    ''' the method returns False and ACsvIsSavedOnlyWhenThePageHandlerAgrees expects no
    ''' OnDownloadComplete entry to follow.
    ''' </summary>
    Public Overrides Function OnBeforeDownload(webui As WebUI, ByRef fileName As String) As Boolean
        fileName = SaveAs
        Return SaveAs IsNot Nothing
    End Function
    Public Overrides Sub OnDownloadComplete(webui As WebUI, fileName As String)
        TestApp.Record("ScrScrape.OnDownloadComplete " & fileName)
    End Sub
End Class

''' <summary>A page and a CSV file served on 127.0.0.1 by python3's http.server, for the scraper to load.</summary>
Public NotInheritable Class ScrServer
    Implements IDisposable
    ''' <summary>
    ''' Initialised before the constructor body runs, so Dir already exists when page.html and
    ''' data.csv are written into it, and Dispose deletes it with everything saved there.
    ''' </summary>
    Public ReadOnly Dir As String = NewFolder()
    Public ReadOnly Url As String
    Private ReadOnly _server As Process

    Public Sub New()
        File.WriteAllText(Path.Combine(Dir, "page.html"), "<html><body><h1>Scraped on 127.0.0.1</h1></body></html>")
        ' Written with vbLf endings; the download test compares the saved file with this exact
        ' text, so a change here must be matched there.
        File.WriteAllText(Path.Combine(Dir, "data.csv"), "fruit,count" & vbLf & "apple,3" & vbLf)
        Dim port = FreePort()
        Url = $"http://127.0.0.1:{port}/"
        _server = StartServer("python3", $"-m http.server {port} --bind 127.0.0.1 --directory ""{Dir}""", port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its folder is deleted.
        _server.Kill()
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' The xUnit "app" collection keeps these tests from running alongside the other tests that use the
''' one app window, and IClassFixture gives every test in the class the same ScrServer, disposed
''' after the last one.
''' </summary>
<Collection("app")>
Public Class ScrTests
    Implements IClassFixture(Of ScrServer)
    Private ReadOnly _server As ScrServer

    Public Sub New(server As ScrServer)
        _server = server
        ' xUnit builds a new instance per test, so each test starts on scrscrape.html with the
        ' recorded calls cleared by Navigate.
        TestApp.Navigate("scrscrape.html", "ScrScrape")
    End Sub

    Private Shared Function Count(scripts As List(Of String), part As String) As Integer
        ' Matches by substring, so a script that merely contains the part, such as a wrapper
        ' around scrDeferred(), still counts.
        Return scripts.Where(Function(s) s.Contains(part)).Count()
    End Function

    <Fact>
    Public Sub ScraperLoadsAPageOnceEachAndTakesItsScripts()
        Dim webui = TestApp.WebUI, scraper = webui.BrowserScrape
        ' The baseline for every count below, so scripts left by loads from earlier tests drop out
        ' of the expected numbers.
        Dim before = scraper.ExecutedScripts
        ' Wait returns False after 20 s, which fails the assertion instead of hanging the test.
        Assert.True(webui.ScraperLoadURL(_server.Url & "page.html").Wait(20000))
        Assert.Contains("ScrScrape.PageLoadComplete " & _server.Url & "page.html", TestApp.Recorded())
        ' Read from the scraper's own main frame, so the heading written by ScrServer proves the
        ' scraper, not the main browser, loaded it.
        Assert.Contains("Scraped on 127.0.0.1", scraper.GetBrowser().MainFrame.GetSourceAsync().Result)
        Assert.True(webui.ScraperLoadURL(_server.Url & "page.html?again", injectJQuery:=False).Wait(20000))
        Dim after = scraper.ExecutedScripts
        ' One size override per load (not one more per earlier call), jQuery only where asked for.
        Assert.Equal(Count(before, "outerWidth") + 2, Count(after, "outerWidth"))
        Assert.Equal(Count(before, "Adds jQuery") + 1, Count(after, "Adds jQuery"))

        webui.ScraperExecuteJavaScript("scrExecuted()")
        webui.ScraperEvaluateJavaScript("scrEvaluated()")
        webui.ScraperInjectJQuery()
        webui.ScraperDeferScriptExecute("scrDeferred()", 50)
        ' The deferred script runs only after its delay, so the test polls until it shows up once
        ' instead of counting straight away.
        Assert.True(TestApp.WaitFor(Function() Count(scraper.ExecutedScripts, "scrDeferred()") = 1))
        after = scraper.ExecutedScripts
        ' jQuery rises by 2 over the baseline: one from the first load and one from
        ' ScraperInjectJQuery, none from the load with injectJQuery False.
        Assert.Equal({1, 1, Count(before, "Adds jQuery") + 2}, {Count(after, "scrExecuted()"), Count(after, "scrEvaluated()"), Count(after, "Adds jQuery")})

        ' The first top given wins; HideScraper puts it off screen again.
        webui.ShowScraper(120)
        webui.ShowScraper(300)
        ' Top belongs to a control on the UI thread, so it is read through OnUI and polled until
        ' the change lands.
        Assert.True(TestApp.WaitFor(Function() TestApp.OnUI(Function() scraper.Top) = 120))
        webui.HideScraper()
        Assert.True(TestApp.WaitFor(Function() TestApp.OnUI(Function() scraper.Top) = -32000))
    End Sub

    <Fact>
    Public Sub ACsvIsSavedOnlyWhenThePageHandlerAgrees()
        ' Kept inside the server's folder, so ScrServer.Dispose removes the saved file.
        Dim saveAs = Path.Combine(_server.Dir, "saved.csv")
        ' Reset first because the shared value may still hold a path from an earlier test.
        ScrScrape.SaveAs = Nothing
        Assert.True(TestApp.WebUI.ScraperLoadURL(_server.Url & "data.csv").Wait(20000))
        Assert.DoesNotContain(TestApp.Recorded(), Function(c) c.StartsWith("ScrScrape.OnDownloadComplete"))
        ScrScrape.SaveAs = saveAs
        Assert.True(TestApp.WebUI.ScraperLoadURL(_server.Url & "data.csv").Wait(20000))
        Assert.Contains("ScrScrape.OnDownloadComplete " & saveAs, TestApp.Recorded())
        Assert.Equal("fruit,count" & vbLf & "apple,3" & vbLf, File.ReadAllText(saveAs))
    End Sub
End Class

Public Class ScrSteamTests
    ''' <summary>Runs the ScrSteam child app; closes a message box titled with its name when one shows.</summary>
    Private Shared Function RunChild(ParamArray args As String()) As (output As String, messageBox As Boolean)
        ' Runs the ScrSteam child and polls for its message box until it exits or 60 s pass.
        Using child = ChildApp.Start("ScrSteam", args)
            ' Read asynchronously from the start, so a full output pipe cannot stall the child
            ' while the loop below waits on it.
            Dim output = child.StandardOutput.ReadToEndAsync()
            Dim boxSeen = False, until = DateTime.Now.AddSeconds(60)
            While Not child.WaitForExit(200) AndAlso DateTime.Now < until
                ' Anchored pattern: only a visible window whose title is exactly the child's name
                ' matches; xdotool prints one window id per line, or nothing.
                Dim search = Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name ""^JalsaRix Child ScrSteam$""") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                Dim window = search.StandardOutput.ReadToEnd().Trim()
                search.WaitForExit()
                If window.Length > 0 Then
                    boxSeen = True
                    ' Presses Return in the first matching window to dismiss the box, so the child
                    ' can go on and exit.
                    Process.Start(New ProcessStartInfo("xdotool", $"key --window {window.Split()(0)} Return") With {.UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
                End If
            End While
            ' A child still running at the deadline is killed, and the exit-code check below then
            ' decides the test.
            If Not child.HasExited Then child.Kill()
            child.WaitForExit()
            Assert.Equal(0, child.ExitCode)
            Return (output.Result.Trim(), boxSeen)
        End Using
    End Function

    <Fact>
    Public Sub SteamChecksTheLicenceOnlyForAnAppIdInstalledThroughSteam()
        ' The install files are written beside the assembly that holds ChildApp and removed in the
        ' Finally block, so later runs start without them.
        Dim dir = Path.GetDirectoryName(GetType(ChildApp).Assembly.Location)
        Dim files = {Path.Combine(dir, "0_install.vdf"), Path.Combine(dir, "4242_install.vdf")}
        For Each f In files
            File.WriteAllText(f, """AppState"" {}")
        Next
        Try
            ' App id 0 has an install file yet is not treated as Steam, and 4243 has none; only
            ' 4242 with "subscribed" passes both checks.
            Assert.Equal(("UsingSteam False SteamAppValid False", False), RunChild("0"))
            Assert.Equal(("UsingSteam False SteamAppValid False", False), RunChild("4243"))
            Assert.Equal(("UsingSteam True SteamAppValid True", False), RunChild("4242", "subscribed"))
            ' Not subscribed (the stand-in's default): the code's message, then the app ends.
            Assert.Equal(("", True), RunChild("4242"))
        Finally
            For Each f In files
                File.Delete(f)
            Next
        End Try
    End Sub
End Class
