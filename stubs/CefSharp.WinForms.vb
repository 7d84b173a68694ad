' Stand-in for CefSharp.WinForms.ChromiumWebBrowser (the Chromium browser control): a plain Windows
' Forms control with no HTML layout and no script engine. It navigates one request at a time on its
' own worker thread (as CEF calls its handlers off the UI thread): it gets each document from the
' registered scheme handler factories (or from the network for http/https without one), raises the
' request, load, display, keyboard, find and download callbacks JalsaRix handles, keeps the
' document's source and the scripts it is sent, and paints the document's text. With a remote
' debugging port set, http://localhost:<port>/json lists the open browsers as Chromium does.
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
        Implements IWebBrowser

        ' A script that assigns a quoted URL to window.location.href or location.href navigates there.
        Private Shared ReadOnly NavigationScript As New Regex("(?<![\w.$])(?:window\.)?location\.href\s*=\s*(['""])(?<url>.*?)\1")
        ' The open browsers, for the remote debugging server's page list.
        Private Shared ReadOnly OpenBrowsers As New List(Of ChromiumWebBrowser)
        Private ReadOnly _debugId As String = Guid.NewGuid().ToString("N").ToUpperInvariant()

        Private ReadOnly _lock As New Object
        Private ReadOnly _work As New BlockingCollection(Of Action)
        Private ReadOnly _browser As StandInBrowser
        Private ReadOnly _repository As New Global.CefSharp.Internals.JavascriptObjectRepository
        Private ReadOnly _initialAddress As String
        Private ReadOnly _backList As New List(Of String)
        Private ReadOnly _executedScripts As New List(Of String)
        Private _address As String
        Private _loadedAddress As String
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
        Public Property BrowserSettings As IBrowserSettings = New BrowserSettings

        Public Event IsBrowserInitializedChanged As EventHandler
        Public Event LoadingStateChanged As EventHandler(Of LoadingStateChangedEventArgs)

        Public Sub New(Optional address As String = "")
            _initialAddress = address
            _address = address
            _browser = New StandInBrowser(Me)
            SyncLock OpenBrowsers
                OpenBrowsers.Add(Me)
            End SyncLock
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = Color.White
            ForeColor = Color.Black
            Dim worker As New Thread(AddressOf RunWork) With {.IsBackground = True, .Name = "ChromiumWebBrowser stand-in"}
            worker.Start()
        End Sub

        Public ReadOnly Property Address As String Implements IWebBrowser.Address
            Get
                SyncLock _lock
                    Return _address
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsBrowserInitialized As Boolean Implements IWebBrowser.IsBrowserInitialized
            Get
                Return _initialized
            End Get
        End Property

        Public ReadOnly Property CanExecuteJavascriptInMainFrame As Boolean Implements IWebBrowser.CanExecuteJavascriptInMainFrame
            Get
                Return _documentLoaded
            End Get
        End Property

        Public ReadOnly Property JavascriptObjectRepository As Global.CefSharp.Internals.JavascriptObjectRepository
            Get
                Return _repository
            End Get
        End Property

        ''' <summary>
        ''' The stand-in's own record for tests: every script this browser was sent to run or evaluate,
        ''' in order (a copy).
        ''' </summary>
        Public ReadOnly Property ExecutedScripts As List(Of String)
            Get
                SyncLock _executedScripts
                    Return New List(Of String)(_executedScripts)
                End SyncLock
            End Get
        End Property

        Public Function GetBrowser() As IBrowser Implements IWebBrowser.GetBrowser
            Return _browser
        End Function

        Public Sub Load(url As String) Implements IWebBrowser.Load
            _navigationRequested = True
            Queue(Sub() Navigate(url, True))
        End Sub

        ''' <summary>
        ''' The stand-in's entry for a request the page's script would make (ajax://, http://page/,
        ''' dll:// files ...): routes the URL like a navigation's request, with a POST body when one is
        ''' given, and returns the response without navigating. Nothing when the request fails or is
        ''' cancelled. Runs on the caller's thread.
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
            Dim frame = _browser.Frame
            Dim request As New StandInRequest(url)

            Dim requestHandler = Me.RequestHandler
            If requestHandler IsNot Nothing AndAlso requestHandler.OnBeforeBrowse(Me, _browser, frame, request, False, False) Then Return

            RaiseLoadingState(True)

            Dim response = GetResponse(request)

            If response Is Nothing Then
                LoadHandler?.OnLoadError(Me, New LoadErrorEventArgs())
            ElseIf DownloadHandler IsNot Nothing AndAlso IsDownload(response.MimeType) Then
                ' A file the browser saves rather than shows: the page stays as it is.
                Dim item As New DownloadItem With {.MimeType = response.MimeType, .SuggestedFileName = FileNameFromUrl(url)}
                DownloadHandler.OnBeforeDownload(Me, _browser, item, New BeforeDownloadCallback(Me, item, response.Bytes))
            Else
                SyncLock _lock
                    If addToBackList AndAlso Not String.IsNullOrEmpty(_loadedAddress) AndAlso _loadedAddress <> url Then _backList.Add(_loadedAddress)
                    _loadedAddress = url
                    _address = url
                    _document = ShownDocument(response)
                    _documentText = VisibleText(_document)
                    frame.Url = url
                End SyncLock
                DisplayHandler?.OnAddressChanged(Me, New AddressChangedEventArgs())
                LoadHandler?.OnFrameLoadStart(Me, New FrameLoadStartEventArgs())
                Repaint()
                _documentLoaded = True
                RenderProcessMessageHandler?.OnContextCreated(Me, _browser, frame)
                LoadHandler?.OnFrameLoadEnd(Me, New FrameLoadEndEventArgs())
            End If

            RaiseLoadingState(False)
        End Sub

        Private Sub RaiseLoadingState(isLoading As Boolean)
            Dim args As New LoadingStateChangedEventArgs(_browser, isLoading)
            LoadHandler?.OnLoadingStateChange(Me, args)
            RaiseEvent LoadingStateChanged(Me, args)
        End Sub

        Private Shared Function IsDownload(mimeType As String) As Boolean
            Dim mime As String = If(mimeType, "").ToLowerInvariant()
            Return mime = "text/csv" OrElse mime = "application/octet-stream"
        End Function

        Private Shared Function FileNameFromUrl(url As String) As String
            Dim path As String = url
            Dim cut As Integer = path.IndexOfAny({"?"c, "#"c})
            If cut >= 0 Then path = path.Substring(0, cut)
            Dim name As String = Uri.UnescapeDataString(path.Substring(path.LastIndexOf("/"c) + 1))
            Return If(name.Length = 0, "download", name)
        End Function

        ''' <summary>
        ''' The response to a request: from the scheme handler factory registered for the URL's scheme
        ''' and host, else from the network for http/https. Nothing when it fails.
        ''' </summary>
        Private Function GetResponse(request As StandInRequest) As FetchResponse
            Dim scheme As String = "", host As String = ""
            SplitUrl(request.Url, scheme, host)

            If scheme = "about" Then Return New FetchResponse(200, "text/html", New Byte() {})
            Dim debugging = DebuggingTargets(request.Url)
            If debugging IsNot Nothing Then Return debugging

            Dim registration = Cef.FindScheme(scheme, host)
            Dim handler As IResourceHandler = Nothing
            If registration IsNot Nothing AndAlso registration.SchemeHandlerFactory IsNot Nothing Then
                handler = registration.SchemeHandlerFactory.Create(_browser, _browser.Frame, scheme, request)
            End If

            If handler IsNot Nothing Then Return RunHandler(handler, request)
            If scheme = "http" OrElse scheme = "https" Then Return FetchFromNetwork(request)
            Return Nothing
        End Function

        ''' <summary>
        ''' What the remote debugging server answers at http://localhost:{port}/json: one entry per
        ''' open browser, with its DevTools front end. Nothing for any other URL.
        ''' </summary>
        Private Shared Function DebuggingTargets(url As String) As FetchResponse
            Dim port As Integer = Cef.RemoteDebuggingPort
            Dim target As Uri = Nothing
            If port = 0 OrElse Not Uri.TryCreate(url, UriKind.Absolute, target) OrElse Not target.IsLoopback OrElse
               target.Port <> port OrElse target.AbsolutePath.TrimEnd("/"c) <> "/json" Then Return Nothing
            Dim entries As New List(Of String)
            SyncLock OpenBrowsers
                For Each browser In OpenBrowsers
                    Dim page As String = $"localhost:{port}/devtools/page/{browser._debugId}"
                    Dim address As String = System.Web.HttpUtility.JavaScriptStringEncode(browser.Address, True)
                    entries.Add($"{{""description"": """", ""devtoolsFrontendUrl"": ""/devtools/inspector.html?ws={page}"", ""id"": ""{browser._debugId}"", " &
                                $"""title"": {address}, ""type"": ""page"", ""url"": {address}, ""webSocketDebuggerUrl"": ""ws://{page}""}}")
                Next
            End SyncLock
            Return New FetchResponse(200, "application/json", Encoding.UTF8.GetBytes("[" & String.Join(", ", entries) & "]"))
        End Function

        ''' <summary>The document a response makes: Chromium shows plain text and JSON in a pre element.</summary>
        Private Shared Function ShownDocument(response As FetchResponse) As String
            Dim mime As String = If(response.MimeType, "").ToLowerInvariant()
            If mime <> "text/plain" AndAlso mime <> "application/json" Then Return response.Text
            Return "<html><head></head><body><pre>" & response.Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;") & "</pre></body></html>"
        End Function

        Private Shared Function RunHandler(handler As IResourceHandler, request As IRequest) As FetchResponse
            Try
                Dim callback As New StandInCallback()
                Dim result As CefReturnValue = handler.ProcessRequestAsync(request, callback)
                Dim handled As Boolean
                Select Case result
                    Case CefReturnValue.Continue
                        handled = Not callback.Cancelled
                    Case CefReturnValue.Cancel
                        handled = False
                    Case Else
                        ' ContinueAsync, or any other value (the handlers return CType(-1, ...) after
                        ' Continue()): handled once the handler has called Continue().
                        If Not callback.WaitForAnswer(TimeSpan.FromSeconds(30)) Then Return Nothing
                        handled = callback.Continued
                End Select

                If Not handled Then Return Nothing

                Return New FetchResponse(handler.StatusCode, handler.MimeType, ReadAll(handler.Stream))
            Finally
                handler.Dispose()
            End Try
        End Function

        Private Shared Function ReadAll(stream As Stream) As Byte()
            If stream Is Nothing Then Return New Byte() {}
            If stream.CanSeek Then stream.Position = 0
            Using memory As New MemoryStream()
                stream.CopyTo(memory)
                Return memory.ToArray()
            End Using
        End Function

        Private Shared Function FetchFromNetwork(request As IRequest) As FetchResponse
            Dim response As HttpWebResponse
            Try
                Dim web = CType(WebRequest.Create(request.Url), HttpWebRequest)
                response = CType(web.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                response = CType(ex.Response, HttpWebResponse)
            Catch ex As Exception
                Return Nothing
            End Try
            Using response
                Dim mime As String = If(response.ContentType, "").Split(";"c)(0).Trim()
                Using body = response.GetResponseStream()
                    Return New FetchResponse(CInt(response.StatusCode), mime, ReadAll(body))
                End Using
            End Using
        End Function

        ''' <summary>The URL's scheme and host, lower case ("" when it has none).</summary>
        Private Shared Sub SplitUrl(url As String, ByRef scheme As String, ByRef host As String)
            scheme = ""
            host = ""
            If url Is Nothing Then Return
            Dim colon As Integer = url.IndexOf(":"c)
            If colon <= 0 Then Return
            scheme = url.Substring(0, colon).ToLowerInvariant()
            Dim rest As String = url.Substring(colon + 1)
            If Not rest.StartsWith("//") Then Return
            rest = rest.Substring(2)
            Dim [end] As Integer = rest.IndexOfAny({"/"c, "?"c, "#"c, "\"c})
            If [end] >= 0 Then rest = rest.Substring(0, [end])
            rest = rest.Substring(rest.LastIndexOf("@"c) + 1)
            Dim port As Integer = rest.LastIndexOf(":"c)
            If port >= 0 AndAlso Not rest.EndsWith("]") Then rest = rest.Substring(0, port)
            host = rest.ToLowerInvariant()
        End Sub

        Friend ReadOnly Property CanGoBack As Boolean
            Get
                SyncLock _lock
                    Return _backList.Count > 0
                End SyncLock
            End Get
        End Property

        Friend Sub GoBack()
            Dim target As String
            SyncLock _lock
                If _backList.Count = 0 Then Return
                target = _backList(_backList.Count - 1)
                _backList.RemoveAt(_backList.Count - 1)
            End SyncLock
            Queue(Sub() Navigate(target, False))
        End Sub

        Friend Sub ReloadPage()
            Dim target As String = If(_loadedAddress, Address)
            If Not String.IsNullOrEmpty(target) Then Queue(Sub() Navigate(target, False))
        End Sub

#End Region

#Region "Document and script"

        Friend ReadOnly Property Document As String
            Get
                SyncLock _lock
                    Return _document
                End SyncLock
            End Get
        End Property

        Friend Sub ExecuteScript(script As String)
            SyncLock _executedScripts
                _executedScripts.Add(script)
            End SyncLock
            Dim navigation = NavigationScript.Match(If(script, ""))
            If navigation.Success Then Load(ResolveUrl(navigation.Groups("url").Value))
        End Sub

        Friend Function EvaluateScript(script As String) As Task(Of JavascriptResponse)
            SyncLock _executedScripts
                _executedScripts.Add(script)
            End SyncLock
            Return Task.FromResult(New JavascriptResponse With {.Success = False, .Message = "The browser stand-in has no script engine."})
        End Function

        Private Function ResolveUrl(url As String) As String
            Dim absolute As Uri = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, absolute) Then Return url
            Dim current As Uri = Nothing
            If Uri.TryCreate(If(_loadedAddress, ""), UriKind.Absolute, current) AndAlso Uri.TryCreate(current, url, absolute) Then Return absolute.ToString()
            Return url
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

        Friend Sub FindText(identifier As Integer, searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            Queue(Sub()
                      Dim text As String
                      SyncLock _lock
                          text = _documentText
                      End SyncLock
                      Dim count As Integer = 0
                      If Not String.IsNullOrEmpty(searchText) Then
                          Dim comparison = If(matchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
                          Dim index As Integer = text.IndexOf(searchText, comparison)
                          While index >= 0
                              count += 1
                              index = text.IndexOf(searchText, index + searchText.Length, comparison)
                          End While
                      End If

                      If count = 0 Then
                          _findOrdinal = 0
                      ElseIf findNext AndAlso searchText = _findText AndAlso _findOrdinal > 0 Then
                          _findOrdinal = If(forward, _findOrdinal Mod count + 1, (_findOrdinal + count - 2) Mod count + 1)
                      Else
                          _findOrdinal = 1
                      End If
                      _findText = searchText

                      FindHandler?.OnFindResult(Me, _browser, identifier, count, New Structs.Rect(), _findOrdinal, True)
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

        Friend ReadOnly Property WindowHandle As IntPtr
            Get
                Return _windowHandle
            End Get
        End Property

        Friend Sub FocusFromHost()
            If Not IsHandleCreated OrElse IsDisposed Then Return
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(Sub() Focus()))
            Else
                Focus()
            End If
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
            Dim text As String
            SyncLock _lock
                text = _documentText
            End SyncLock
            If text.Length > 0 Then
                Dim area As New RectangleF(4, 4, Math.Max(0, ClientSize.Width - 8), Math.Max(0, ClientSize.Height - 8))
                e.Graphics.DrawString(text, Font, Brushes.Black, area)
            End If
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
            Dim windowsKeyCode As Integer = CInt(e.KeyCode)
            Dim nativeKeyCode As Integer = e.KeyValue
            Dim isSystemKey As Boolean = e.Alt
            Dim modifiers As CefEventFlags = CefEventFlags.None
            If e.Control Then modifiers = modifiers Or CefEventFlags.ControlDown
            If e.Shift Then modifiers = modifiers Or CefEventFlags.ShiftDown
            If e.Alt Then modifiers = modifiers Or CefEventFlags.AltDown
            Queue(Sub()
                      Dim handler = KeyboardHandler
                      If handler Is Nothing Then Return
                      Dim isKeyboardShortcut As Boolean = False
                      If handler.OnPreKeyEvent(Me, _browser, type, windowsKeyCode, nativeKeyCode, modifiers, isSystemKey, isKeyboardShortcut) Then Return
                      handler.OnKeyEvent(Me, _browser, type, windowsKeyCode, nativeKeyCode, modifiers, isSystemKey)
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
        Public Sub New(statusCode As Integer, mimeType As String, bytes As Byte())
            Me.StatusCode = statusCode
            Me.MimeType = mimeType
            Me.Bytes = bytes
        End Sub
        Public ReadOnly Property StatusCode As Integer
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

    Friend Class StandInBrowser
        Implements IBrowser, IBrowserHost

        Private ReadOnly _owner As ChromiumWebBrowser

        Public Sub New(owner As ChromiumWebBrowser)
            _owner = owner
            Frame = New StandInFrame(owner)
        End Sub

        Public ReadOnly Property Frame As StandInFrame

        Public ReadOnly Property MainFrame As IFrame Implements IBrowser.MainFrame
            Get
                Return Frame
            End Get
        End Property

        Public ReadOnly Property CanGoBack As Boolean Implements IBrowser.CanGoBack
            Get
                Return _owner.CanGoBack
            End Get
        End Property

        Public Sub GoBack() Implements IBrowser.GoBack
            _owner.GoBack()
        End Sub

        Public Sub Reload(ignoreCache As Boolean) Implements IBrowser.Reload
            _owner.ReloadPage()
        End Sub

        Public Function GetHost() As IBrowserHost Implements IBrowser.GetHost
            Return Me
        End Function

        Public Function GetWindowHandle() As IntPtr Implements IBrowserHost.GetWindowHandle
            Return _owner.WindowHandle
        End Function

        Public Sub SetFocus(focus As Boolean) Implements IBrowserHost.SetFocus
            If focus Then _owner.FocusFromHost()
        End Sub

        ''' <summary>There are no developer tools here.</summary>
        Public Sub ShowDevTools(windowInfo As IWindowInfo, inspectElementAtX As Integer, inspectElementAtY As Integer) Implements IBrowserHost.ShowDevTools
        End Sub

        Public Sub Find(identifier As Integer, searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean) Implements IBrowserHost.Find
            _owner.FindText(identifier, searchText, forward, matchCase, findNext)
        End Sub

        Public Sub StopFinding(clearSelection As Boolean) Implements IBrowserHost.StopFinding
            _owner.StopFinding()
        End Sub
    End Class

    Friend Class StandInFrame
        Implements IFrame

        Private ReadOnly _owner As ChromiumWebBrowser
        Private _url As String = ""

        Public Sub New(owner As ChromiumWebBrowser)
            _owner = owner
        End Sub

        Public Property Url As String Implements IFrame.Url
            Get
                Return _url
            End Get
            Set(value As String)
                _url = value
            End Set
        End Property

        Public Function GetSourceAsync() As Task(Of String) Implements IFrame.GetSourceAsync
            Return Task.FromResult(_owner.Document)
        End Function

        Public Sub ExecuteJavaScriptAsync(code As String) Implements IFrame.ExecuteJavaScriptAsync
            _owner.ExecuteScript(code)
        End Sub

        Public Function EvaluateScriptAsync(script As String) As Task(Of JavascriptResponse) Implements IFrame.EvaluateScriptAsync
            Return _owner.EvaluateScript(script)
        End Function
    End Class

    ''' <summary>Saves the downloaded bytes where the download handler says, then reports it complete.</summary>
    Friend Class BeforeDownloadCallback
        Implements IBeforeDownloadCallback, IDownloadItemCallback

        Private ReadOnly _owner As ChromiumWebBrowser
        Private ReadOnly _item As DownloadItem
        Private ReadOnly _bytes As Byte()
        Private _continued As Boolean

        Public Sub New(owner As ChromiumWebBrowser, item As DownloadItem, bytes As Byte())
            _owner = owner
            _item = item
            _bytes = bytes
        End Sub

        Public Sub [Continue](downloadPath As String, showDialog As Boolean) Implements IBeforeDownloadCallback.Continue
            If _continued Then Return
            _continued = True
            Dim path As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(downloadPath), _item.SuggestedFileName, downloadPath))
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            File.WriteAllBytes(path, _bytes)
            _item.IsComplete = True
            _owner.DownloadHandler?.OnDownloadUpdated(_owner, _owner.GetBrowser(), _item, Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
