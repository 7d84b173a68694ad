' Stand-in for CefSharp.WinForms.ChromiumWebBrowser (the Chromium browser control): a plain Windows
' Forms control with no HTML layout and no script engine, and its own IBrowser, host and main frame.
' It navigates one request at a time on its own worker thread (as CEF calls its handlers off the UI
' thread): it gets each document from the registered scheme handler factories (or from the network for
' http/https without one), raises the request, load, keyboard, find and download callbacks JalsaRix
' handles, keeps the document's source and the scripts it is sent, and paints the document's text.
' With a remote debugging port set, http://localhost:<port>/json lists the open browsers as Chromium does.
Imports System.IO
Imports System.Net
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks

Namespace CefSharp.WinForms

    Public Class ChromiumWebBrowser
        Inherits Control
        Implements IWebBrowser, IBrowser, IBrowserHost, IFrame

        ' A script that assigns a quoted URL to window.location.href or location.href navigates there.
        Private Shared ReadOnly NavigationScript As New Regex("(?<![\w.$])(?:window\.)?location\.href\s*=\s*(['""])(?<url>.*?)\1")
        Private Shared ReadOnly UrlParts As New Regex("^(?<scheme>[^:/?#]+):(//(?<host>[^/?#\\:]*))?")
        ' The open browsers, for the remote debugging server's page list.
        Private Shared ReadOnly OpenBrowsers As New List(Of ChromiumWebBrowser)
        Private ReadOnly _debugId As String = Guid.NewGuid().ToString("N")

        Private ReadOnly _lock As New Object
        Private ReadOnly _work As New BlockingCollection(Of Action)
        Private ReadOnly _repository As New Global.CefSharp.Internals.JavascriptObjectRepository
        Private ReadOnly _initialAddress As String
        Private ReadOnly _backList As New List(Of String)
        Private ReadOnly _executedScripts As New List(Of String)
        Private _address As String
        Private _loadedAddress As String = ""
        Private _document As String = ""
        Private _documentText As String = ""
        Private _documentLoaded As Boolean
        Private _navigationRequested As Boolean
        Private _initialized As Boolean
        Private _windowHandle As IntPtr
        Private _findText As String
        Private _findOrdinal As Integer

        Public Property KeyboardHandler As IKeyboardHandler
        Public Property RequestHandler As IRequestHandler
        Public Property LoadHandler As ILoadHandler
        Public Property DisplayHandler As IDisplayHandler
        Public Property RenderProcessMessageHandler As IRenderProcessMessageHandler
        Public Property LifeSpanHandler As ILifeSpanHandler
        Public Property DownloadHandler As IDownloadHandler
        Public Property MenuHandler As IContextMenuHandler
        Public Property FindHandler As IFindHandler
        Public Property BrowserSettings As New BrowserSettings

        Public Event IsBrowserInitializedChanged As EventHandler
        Public Event LoadingStateChanged As EventHandler(Of LoadingStateChangedEventArgs)

        Public Sub New(address As String)
            _initialAddress = address
            _address = address
            SyncLock OpenBrowsers
                OpenBrowsers.Add(Me)
            End SyncLock
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = Color.White
            ForeColor = Color.Black
            Dim worker As New Thread(AddressOf RunWork) With {.IsBackground = True, .Name = "ChromiumWebBrowser stand-in"}
            worker.Start()
        End Sub

        Public ReadOnly Property Address As String
            Get
                SyncLock _lock
                    Return _address
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsBrowserInitialized As Boolean
            Get
                Return _initialized
            End Get
        End Property

        Public ReadOnly Property CanExecuteJavascriptInMainFrame As Boolean
            Get
                Return _documentLoaded
            End Get
        End Property

        Public ReadOnly Property JavascriptObjectRepository As Global.CefSharp.Internals.JavascriptObjectRepository
            Get
                Return _repository
            End Get
        End Property

        ''' <summary>The stand-in's own record for tests: a copy of every script sent to run or evaluate, in order.</summary>
        Public ReadOnly Property ExecutedScripts As List(Of String)
            Get
                SyncLock _executedScripts
                    Return New List(Of String)(_executedScripts)
                End SyncLock
            End Get
        End Property

        Public Function GetBrowser() As IBrowser
            Return Me
        End Function

        Public Function GetBrowserHost() As IBrowserHost
            Return Me
        End Function

        Public Sub Load(url As String)
            _navigationRequested = True
            Queue(Sub() Navigate(url, True))
        End Sub

        Public Sub Reload(ignoreCache As Boolean)
            ' The ignoreCache argument is ignored in this stub: each reload asks the scheme
            ' handler or the network again, while CefSharp honours the flag.
            Dim target As String = If(_loadedAddress = "", Address, _loadedAddress)
            If Not String.IsNullOrEmpty(target) Then Queue(Sub() Navigate(target, False))
        End Sub

        ''' <summary>There are no developer tools here.</summary>
        Public Sub ShowDevTools(windowInfo As IWindowInfo, inspectElementAtX As Integer, inspectElementAtY As Integer)
        End Sub

        ''' <summary>
        ''' The stand-in's entry for a request a page's script would make (ajax://, http://page/ ...): the
        ''' response, without navigating, on the caller's thread; Nothing when it fails or is cancelled.
        ''' </summary>
        Public Function Fetch(url As String, Optional postBody As String = Nothing) As FetchResponse
            Return GetResponse(New StandInRequest(url, postBody))
        End Function

#Region "Navigation"

        Private Sub Queue(work As Action)
            Try
                _work.Add(work)
            Catch ex As InvalidOperationException
                ' Disposed: the browser takes no more work.
            End Try
        End Sub

        Private Sub RunWork()
            For Each work In _work.GetConsumingEnumerable()
                Try
                    work()
                Catch ex As ThreadAbortException
                    ' The process is ending.
                Catch ex As Exception
                    Console.Error.WriteLine("ChromiumWebBrowser stand-in: a callback threw: " & ex.ToString())
                End Try
            Next
        End Sub

        Private Sub Navigate(url As String, addToBackList As Boolean)
            Dim request As New StandInRequest(url)
            ' This stub always passes False for userGesture and isRedirect, whereas CefSharp
            ' reports whether a user gesture started the navigation and whether it is a redirect.
            If RequestHandler?.OnBeforeBrowse(Me, Me, Me, request, False, False) Then Return

            RaiseLoadingState(True)

            Dim response = GetResponse(request)

            If response Is Nothing Then
                LoadHandler?.OnLoadError(Me, New LoadErrorEventArgs())
            ElseIf DownloadHandler IsNot Nothing AndAlso response.MimeType = "text/csv" Then
                ' A file the browser saves rather than shows: the page stays as it is.
                Dim download As New BeforeDownloadCallback(Me, response.Bytes)
                DownloadHandler.OnBeforeDownload(Me, Me, download.Item, download)
            Else
                SyncLock _lock
                    If addToBackList AndAlso _loadedAddress <> "" AndAlso _loadedAddress <> url Then _backList.Add(_loadedAddress)
                    _loadedAddress = url
                    _address = url
                    _document = ShownDocument(response)
                    _documentText = VisibleText(_document)
                End SyncLock
                LoadHandler?.OnFrameLoadStart(Me, New FrameLoadStartEventArgs())
                Repaint()
                _documentLoaded = True
                RenderProcessMessageHandler?.OnContextCreated(Me, Me, Me)
                LoadHandler?.OnFrameLoadEnd(Me, New FrameLoadEndEventArgs())
            End If

            RaiseLoadingState(False)
        End Sub

        Private Sub RaiseLoadingState(isLoading As Boolean)
            Dim args As New LoadingStateChangedEventArgs(Me, isLoading)
            LoadHandler?.OnLoadingStateChange(Me, args)
            RaiseEvent LoadingStateChanged(Me, args)
        End Sub

        ''' <summary>From the scheme handler registered for the URL's scheme and host, else the network for http/https.</summary>
        Private Function GetResponse(request As StandInRequest) As FetchResponse
            Dim parts = UrlParts.Match(request.Url)
            Dim scheme As String = parts.Groups("scheme").Value.ToLowerInvariant()

            If scheme = "about" Then Return New FetchResponse("text/html", {})
            Dim debugging = DebuggingTargets(request.Url)
            If debugging IsNot Nothing Then Return debugging

            Dim handler = Cef.FindScheme(scheme, parts.Groups("host").Value)?.SchemeHandlerFactory.Create(Me, Me, scheme, request)
            If handler IsNot Nothing Then Return RunHandler(handler, request)
            If scheme = "http" OrElse scheme = "https" Then Return FetchFromNetwork(request.Url)
            Return Nothing
        End Function

        ''' <summary>The remote debugging server's answer at http://localhost:{port}/json: each open browser's DevTools front end.</summary>
        Private Shared Function DebuggingTargets(url As String) As FetchResponse
            Dim port As Integer = Cef.Settings.RemoteDebuggingPort
            If url <> $"http://localhost:{port}/json" Then Return Nothing
            Dim entries As New List(Of String)
            SyncLock OpenBrowsers
                For Each browser In OpenBrowsers
                    Dim address As String = System.Web.HttpUtility.JavaScriptStringEncode(browser.Address, True)
                    entries.Add($"{{""devtoolsFrontendUrl"": ""/devtools/inspector.html?ws=localhost:{port}/devtools/page/{browser._debugId}"", ""url"": {address}}}")
                Next
            End SyncLock
            Return New FetchResponse("application/json", Encoding.UTF8.GetBytes("[" & String.Join(", ", entries) & "]"))
        End Function

        ''' <summary>The document a response makes: Chromium shows plain text and JSON in a pre element.</summary>
        Private Shared Function ShownDocument(response As FetchResponse) As String
            Dim mime As String = If(response.MimeType, "").ToLowerInvariant()
            If mime <> "text/plain" AndAlso mime <> "application/json" Then Return response.Text
            Return "<html><head></head><body><pre>" & response.Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;") & "</pre></body></html>"
        End Function

        Private Shared Function RunHandler(handler As IResourceHandler, request As IRequest) As FetchResponse
            Dim callback As New StandInCallback()
            Dim result As CefReturnValue = handler.ProcessRequestAsync(request, callback)
            ' As CefSharp's ResourceHandler: any value but Continue or ContinueAsync cancels.
            If result <> CefReturnValue.Continue AndAlso result <> CefReturnValue.ContinueAsync Then Return Nothing
            ' ContinueAsync: handled once the handler has called Continue().
            If (result <> CefReturnValue.Continue AndAlso Not callback.Answered.Wait(TimeSpan.FromSeconds(30))) OrElse callback.Cancelled Then Return Nothing
            Return New FetchResponse(handler.MimeType, ReadAll(handler.Stream))
        End Function

        Private Shared Function ReadAll(stream As Stream) As Byte()
            If stream Is Nothing Then Return {}
            Using memory As New MemoryStream()
                stream.CopyTo(memory)
                Return memory.ToArray()
            End Using
        End Function

        Private Shared Function FetchFromNetwork(url As String) As FetchResponse
            Try
                Using response = WebRequest.Create(url).GetResponse(), body = response.GetResponseStream()
                    ' WebRequest throws for 4xx and 5xx statuses, so in this stub a server's error
                    ' page gives Nothing and then OnLoadError. Chromium would show the body the
                    ' server sent.
                    Return New FetchResponse(response.ContentType.Split(";"c)(0).Trim(), ReadAll(body))
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private ReadOnly Property CanGoBack As Boolean Implements IBrowser.CanGoBack
            Get
                SyncLock _lock
                    Return _backList.Count > 0
                End SyncLock
            End Get
        End Property

        Private Sub GoBack() Implements IBrowser.GoBack
            Dim target As String
            SyncLock _lock
                If _backList.Count = 0 Then Return
                target = _backList(_backList.Count - 1)
                _backList.RemoveAt(_backList.Count - 1)
            End SyncLock
            Queue(Sub() Navigate(target, False))
        End Sub

#End Region

#Region "Document and script"

        Private ReadOnly Property MainFrame As IFrame Implements IBrowser.MainFrame
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property Url As String Implements IFrame.Url
            Get
                Return _loadedAddress
            End Get
        End Property

        Private Function GetSourceAsync() As Task(Of String) Implements IFrame.GetSourceAsync
            SyncLock _lock
                Return Task.FromResult(_document)
            End SyncLock
        End Function

        Public Sub ExecuteScriptAsync(script As String)
            SyncLock _executedScripts
                _executedScripts.Add(script)
            End SyncLock
            ' In this stub no script runs: it only records the script and follows an assignment to
            ' location.href. CefSharp runs the whole script in the main frame's JavaScript
            ' context.
            Dim navigation = NavigationScript.Match(If(script, ""))
            If navigation.Success Then Load(navigation.Groups("url").Value)
        End Sub

        Public Function EvaluateScriptAsync(script As String) As Task(Of JavascriptResponse)
            SyncLock _executedScripts
                _executedScripts.Add(script)
            End SyncLock
            ' This stub always fails with a fixed message, unlike CefSharp, which evaluates the
            ' script and returns its result or the script's error.
            Return Task.FromResult(New JavascriptResponse With {.Success = False, .Message = "The browser stand-in has no script engine."})
        End Function

        ''' <summary>The document's text as a page shows it: no tags, scripts, styles or blank lines.</summary>
        Private Shared Function VisibleText(html As String) As String
            Dim text As String = Regex.Replace(html, "<(script|style)\b[^>]*>.*?</\1\s*>", " ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "<!--.*?-->", " ", RegexOptions.Singleline)
            text = Regex.Replace(text, "<(br|/p|/div|/h[1-6]|/li|/tr|/title)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]*>", " ")
            text = WebUtility.HtmlDecode(text)
            Dim lines As New List(Of String)
            For Each line In text.Split({ControlChars.Cr, ControlChars.Lf})
                line = Regex.Replace(line, "\s+", " ").Trim()
                If line.Length > 0 Then lines.Add(line)
            Next
            Return String.Join(Environment.NewLine, lines)
        End Function

#End Region

#Region "Find"

        ''' <summary>Counts the text in the document, case ignored (the find box never asks to match it).</summary>
        Friend Sub FindText(identifier As Integer, searchText As String, forward As Boolean, findNext As Boolean)
            Queue(Sub()
                      Dim count As Integer = 0
                      If Not String.IsNullOrEmpty(searchText) Then count = Regex.Matches(_documentText, Regex.Escape(searchText), RegexOptions.IgnoreCase).Count

                      If count = 0 Then
                          _findOrdinal = 0
                      ElseIf findNext AndAlso searchText = _findText AndAlso _findOrdinal > 0 Then
                          _findOrdinal = If(forward, _findOrdinal Mod count + 1, (_findOrdinal + count - 2) Mod count + 1)
                      Else
                          _findOrdinal = 1
                      End If
                      _findText = searchText

                      ' In this stub the selection rectangle is always empty and the single report
                      ' is always final. Chromium gives the match's bounds and may send several
                      ' updates before the final one.
                      FindHandler?.OnFindResult(Me, Me, identifier, count, New Structs.Rect(), _findOrdinal, True)
                  End Sub)
        End Sub

        Friend Sub StopFinding()
            Queue(Sub()
                      _findText = Nothing
                      _findOrdinal = 0
                  End Sub)
        End Sub

#End Region

#Region "Window"

        Private Function GetWindowHandle() As IntPtr Implements IBrowserHost.GetWindowHandle
            Return _windowHandle
        End Function

        Private Sub FocusFromHost(focus As Boolean) Implements IBrowserHost.SetFocus
            ' SetFocus(False) does nothing in this stub, and SetFocus(True) only focuses the
            ' control. In CefSharp the call sets the browser's own focus state either way.
            If focus AndAlso IsHandleCreated Then BeginInvoke(New MethodInvoker(Sub() Me.Focus()))
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            _windowHandle = Handle
            If _initialized Then Return
            _initialized = True
            RaiseEvent IsBrowserInitializedChanged(Me, EventArgs.Empty)
            If Not _navigationRequested AndAlso Not String.IsNullOrEmpty(_initialAddress) Then Load(_initialAddress)
        End Sub

        Private Sub Repaint()
            If Not IsHandleCreated OrElse IsDisposed Then Return
            Try
                BeginInvoke(New MethodInvoker(Sub() Invalidate()))
            Catch ex As InvalidOperationException
                ' The window went away meanwhile.
            End Try
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Color.White)
            Dim area As New RectangleF(4, 4, Math.Max(0, ClientSize.Width - 8), Math.Max(0, ClientSize.Height - 8))
            e.Graphics.DrawString(_documentText, Font, Brushes.Black, area)
            MyBase.OnPaint(e)
        End Sub

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            ' A browser takes every key: arrows, Tab, Esc and F-keys included.
            Return True
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            SendKey(KeyType.RawKeyDown, e)
        End Sub

        Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
            MyBase.OnKeyUp(e)
            SendKey(KeyType.KeyUp, e)
        End Sub

        Private Sub SendKey(type As KeyType, e As KeyEventArgs)
            Dim modifiers As CefEventFlags = CefEventFlags.None
            If e.Control Then modifiers = modifiers Or CefEventFlags.ControlDown
            If e.Shift Then modifiers = modifiers Or CefEventFlags.ShiftDown
            Queue(Sub()
                      Dim handler = KeyboardHandler
                      If handler Is Nothing Then Return
                      Dim isKeyboardShortcut As Boolean = False
                      ' This stub ignores the isKeyboardShortcut value the handler sets. CEF uses
                      ' that flag to decide how to pass the key on.
                      If handler.OnPreKeyEvent(Me, Me, type, e.KeyCode, e.KeyValue, modifiers, e.Alt, isKeyboardShortcut) Then Return
                      handler.OnKeyEvent(Me, Me, type, e.KeyCode, e.KeyValue, modifiers, e.Alt)
                  End Sub)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _work.CompleteAdding()
            SyncLock OpenBrowsers
                OpenBrowsers.Remove(Me)
            End SyncLock
            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class

    ''' <summary>A response as ChromiumWebBrowser.Fetch returns it.</summary>
    Public Class FetchResponse
        Public Sub New(mimeType As String, bytes As Byte())
            Me.MimeType = mimeType
            Me.Bytes = bytes
        End Sub
        Public ReadOnly Property MimeType As String
        Public ReadOnly Property Bytes As Byte()

        ''' <summary>The body as UTF-8 text (a byte order mark is dropped).</summary>
        Public ReadOnly Property Text As String
            Get
                Using reader As New StreamReader(New MemoryStream(Bytes), Encoding.UTF8, True)
                    Return reader.ReadToEnd()
                End Using
            End Get
        End Property
    End Class

    ''' <summary>Saves the downloaded bytes where the download handler says, then reports it complete.</summary>
    Friend Class BeforeDownloadCallback
        Implements IBeforeDownloadCallback, IDownloadItemCallback

        Private ReadOnly _owner As ChromiumWebBrowser
        Private ReadOnly _bytes As Byte()
        Public ReadOnly Item As New DownloadItem

        Public Sub New(owner As ChromiumWebBrowser, bytes As Byte())
            _owner = owner
            _bytes = bytes
        End Sub

        Public Sub [Continue](downloadPath As String, showDialog As Boolean) Implements IBeforeDownloadCallback.Continue
            ' In this stub showDialog is ignored, and the bytes are written at once with no
            ' progress updates. CefSharp shows a save dialog when it is True and reports progress
            ' through OnDownloadUpdated.
            File.WriteAllBytes(downloadPath, _bytes)
            Item.IsComplete = True
            _owner.DownloadHandler.OnDownloadUpdated(_owner, _owner, Item, Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
