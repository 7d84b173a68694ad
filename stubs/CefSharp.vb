' Stand-in for CefSharp (the Chromium browser for .NET): the settings, scheme registration, resource
' handler, request, handler interfaces, event arguments and enums that JalsaRix's code uses, written
' from its callers. There is no Chromium here; the browser control is in CefSharp.WinForms.vb.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Namespace CefSharp

    Public NotInheritable Class Cef

        Private Shared ReadOnly _lock As New Object
        Private Shared _schemes As New List(Of CefCustomScheme)
        Private Shared _remoteDebuggingPort As Integer

        Private Sub New()
        End Sub

        ''' <summary>Keeps the schemes registered on the settings; the browser control routes URLs by them.</summary>
        Public Shared Function Initialize(settings As CefSettings) As Boolean
            SyncLock _lock
                _schemes = New List(Of CefCustomScheme)(settings.CefCustomSchemes)
                _remoteDebuggingPort = settings.RemoteDebuggingPort
            End SyncLock
            Return True
        End Function

        ''' <summary>The port of the remote debugging server the settings asked for (0: none).</summary>
        Friend Shared ReadOnly Property RemoteDebuggingPort As Integer
            Get
                Return _remoteDebuggingPort
            End Get
        End Property

        ''' <summary>No display scaling is set up here.</summary>
        Public Shared Sub EnableHighDPISupport()
        End Sub

        Public Shared Function ColorSetARGB(a As UInteger, r As UInteger, g As UInteger, b As UInteger) As UInteger
            Return (a << 24) Or (r << 16) Or (g << 8) Or b
        End Function

        Public Shared Function GetMimeType(extension As String) As String
            If extension.StartsWith(".") Then extension = extension.Substring(1)
            If extension.Length = 0 Then Return "application/octet-stream"
            Dim mime As String = System.Web.MimeMapping.GetMimeMapping("file." & extension)
            Return If(String.IsNullOrEmpty(mime), "application/octet-stream", mime)
        End Function

        ''' <summary>
        ''' The registration for a URL's scheme and host: one for that domain wins over one for the
        ''' whole scheme (empty DomainName).
        ''' </summary>
        Friend Shared Function FindScheme(scheme As String, host As String) As CefCustomScheme
            Dim anyDomain As CefCustomScheme = Nothing
            SyncLock _lock
                For Each registered In _schemes
                    If Not String.Equals(registered.SchemeName, scheme, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If String.IsNullOrEmpty(registered.DomainName) Then
                        If anyDomain Is Nothing Then anyDomain = registered
                    ElseIf String.Equals(registered.DomainName, host, StringComparison.OrdinalIgnoreCase) Then
                        Return registered
                    End If
                Next
            End SyncLock
            Return anyDomain
        End Function

    End Class

    Public Class CefSettings
        Public Property BackgroundColor As UInteger
        Public Property LogSeverity As LogSeverity
        Public Property CachePath As String
        Public Property RemoteDebuggingPort As Integer
        Public Property PersistSessionCookies As Boolean
        Public Property PersistUserPreferences As Boolean
        Public ReadOnly Property CefCommandLineArgs As New Dictionary(Of String, String)
        Public ReadOnly Property CefCustomSchemes As New List(Of CefCustomScheme)

        Public Sub DisableGpuAcceleration()
            CefCommandLineArgs("disable-gpu") = "1"
        End Sub

        Public Sub RegisterScheme(scheme As CefCustomScheme)
            CefCustomSchemes.Add(scheme)
        End Sub
    End Class

    Public Class CefCustomScheme
        Public Property SchemeName As String
        Public Property DomainName As String
        Public Property SchemeHandlerFactory As ISchemeHandlerFactory
        Public Property IsStandard As Boolean = True
        Public Property IsSecure As Boolean
    End Class

    Public Interface ISchemeHandlerFactory
        Function Create(browser As IBrowser, frame As IFrame, schemeName As String, request As IRequest) As IResourceHandler
    End Interface

    ''' <summary>What the browser asks of a handler: process the request, then hand over the response.</summary>
    Public Interface IResourceHandler
        Inherits IDisposable
        Function ProcessRequestAsync(request As IRequest, callback As ICallback) As CefReturnValue
        Property Stream As IO.Stream
        Property MimeType As String
        Property StatusCode As Integer
    End Interface

    Public Class ResourceHandler
        Implements IResourceHandler

        Public Property Stream As IO.Stream Implements IResourceHandler.Stream
        Public Property MimeType As String Implements IResourceHandler.MimeType
        Public Property StatusCode As Integer Implements IResourceHandler.StatusCode
        Public Property ResponseLength As Long?

        Public Sub New(Optional mimeType As String = "text/html", Optional stream As IO.Stream = Nothing)
            Me.MimeType = mimeType
            Me.Stream = stream
            Me.StatusCode = 200
        End Sub

        ''' <summary>A plain handler answers at once with the stream it holds.</summary>
        Public Overridable Function ProcessRequestAsync(request As IRequest, callback As ICallback) As CefReturnValue Implements IResourceHandler.ProcessRequestAsync
            Return CefReturnValue.Continue
        End Function

        Public Shared Function GetMemoryStream(text As String, encoding As Encoding, Optional includePreamble As Boolean = True) As IO.MemoryStream
            Dim memory As New IO.MemoryStream()
            If includePreamble Then
                Dim preamble As Byte() = encoding.GetPreamble()
                memory.Write(preamble, 0, preamble.Length)
            End If
            Dim bytes As Byte() = encoding.GetBytes(text)
            memory.Write(bytes, 0, bytes.Length)
            memory.Position = 0
            Return memory
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum CefReturnValue
        Cancel = 0
        [Continue] = 1
        ContinueAsync = 2
    End Enum

    Public Interface ICallback
        Inherits IDisposable
        Sub [Continue]()
        Sub Cancel()
    End Interface

    Public Interface IRequest
        ReadOnly Property Url As String
        ReadOnly Property PostData As IPostData
    End Interface

    Public Interface IPostData
        ReadOnly Property Elements As IList(Of IPostDataElement)
    End Interface

    Public Interface IPostDataElement
        ReadOnly Property Bytes As Byte()
    End Interface

    Public Module PostDataExtensions
        ''' <summary>The element's body as text (Encoding.Default unless a charset is named); Nothing when it is empty.</summary>
        <Extension>
        Public Function GetBody(postDataElement As IPostDataElement, Optional charSet As String = Nothing) As String
            Dim bytes As Byte() = postDataElement.Bytes
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            Dim encoding As Encoding = If(charSet Is Nothing, Encoding.Default, Encoding.GetEncoding(charSet))
            Return encoding.GetString(bytes)
        End Function
    End Module

    ' The request and callback the browser stand-in hands to the handlers.
    Friend Class StandInRequest
        Implements IRequest

        Private ReadOnly _url As String
        Private ReadOnly _postData As IPostData

        Public Sub New(url As String, Optional body As String = Nothing)
            _url = url
            If body IsNot Nothing Then _postData = New StandInPostData(Encoding.UTF8.GetBytes(body))
        End Sub

        Public ReadOnly Property Url As String Implements IRequest.Url
            Get
                Return _url
            End Get
        End Property

        Public ReadOnly Property PostData As IPostData Implements IRequest.PostData
            Get
                Return _postData
            End Get
        End Property
    End Class

    Friend Class StandInPostData
        Implements IPostData, IPostDataElement

        Private ReadOnly _bytes As Byte()
        Private ReadOnly _elements As IList(Of IPostDataElement)

        Public Sub New(bytes As Byte())
            _bytes = bytes
            _elements = New List(Of IPostDataElement) From {Me}
        End Sub

        Public ReadOnly Property Elements As IList(Of IPostDataElement) Implements IPostData.Elements
            Get
                Return _elements
            End Get
        End Property

        Public ReadOnly Property Bytes As Byte() Implements IPostDataElement.Bytes
            Get
                Return _bytes
            End Get
        End Property
    End Class

    ''' <summary>Records the handler's answer; the browser waits on it when the handler answers later.</summary>
    Friend Class StandInCallback
        Implements ICallback

        Private ReadOnly _answered As New ManualResetEventSlim(False)
        Public Property Continued As Boolean
        Public Property Cancelled As Boolean

        Public Sub [Continue]() Implements ICallback.Continue
            If Not _answered.IsSet Then Continued = True
            _answered.Set()
        End Sub

        Public Sub Cancel() Implements ICallback.Cancel
            If Not _answered.IsSet Then Cancelled = True
            _answered.Set()
        End Sub

        Public Function WaitForAnswer(timeout As TimeSpan) As Boolean
            Return _answered.Wait(timeout)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Interface IWebBrowser
        ReadOnly Property Address As String
        ReadOnly Property IsBrowserInitialized As Boolean
        ReadOnly Property CanExecuteJavascriptInMainFrame As Boolean
        Sub Load(url As String)
        Function GetBrowser() As IBrowser
    End Interface

    Public Interface IBrowser
        ReadOnly Property MainFrame As IFrame
        ReadOnly Property CanGoBack As Boolean
        Sub GoBack()
        Sub Reload(ignoreCache As Boolean)
        Function GetHost() As IBrowserHost
    End Interface

    Public Interface IFrame
        ReadOnly Property Url As String
        Function GetSourceAsync() As Task(Of String)
        Sub ExecuteJavaScriptAsync(code As String)
        Function EvaluateScriptAsync(script As String) As Task(Of JavascriptResponse)
    End Interface

    Public Interface IBrowserHost
        Function GetWindowHandle() As IntPtr
        Sub SetFocus(focus As Boolean)
        Sub ShowDevTools(windowInfo As IWindowInfo, inspectElementAtX As Integer, inspectElementAtY As Integer)
        Sub Find(identifier As Integer, searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
        Sub StopFinding(clearSelection As Boolean)
    End Interface

    Public Module WebBrowserExtensions

        <Extension>
        Public Function GetBrowserHost(browser As IWebBrowser) As IBrowserHost
            Return browser.GetBrowser().GetHost()
        End Function

        <Extension>
        Public Sub ExecuteScriptAsync(browser As IWebBrowser, script As String)
            browser.GetBrowser().MainFrame.ExecuteJavaScriptAsync(script)
        End Sub

        <Extension>
        Public Function EvaluateScriptAsync(browser As IWebBrowser, script As String) As Task(Of JavascriptResponse)
            Return browser.GetBrowser().MainFrame.EvaluateScriptAsync(script)
        End Function

        <Extension>
        Public Sub Reload(browser As IWebBrowser, Optional ignoreCache As Boolean = False)
            browser.GetBrowser().Reload(ignoreCache)
        End Sub

        <Extension>
        Public Sub ShowDevTools(browser As IWebBrowser, Optional windowInfo As IWindowInfo = Nothing, Optional inspectElementAtX As Integer = 0, Optional inspectElementAtY As Integer = 0)
            browser.GetBrowserHost().ShowDevTools(windowInfo, inspectElementAtX, inspectElementAtY)
        End Sub

        <Extension>
        Public Sub Find(browser As IWebBrowser, identifier As Integer, searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            browser.GetBrowserHost().Find(identifier, searchText, forward, matchCase, findNext)
        End Sub

        <Extension>
        Public Sub StopFinding(browser As IWebBrowser, clearSelection As Boolean)
            browser.GetBrowserHost().StopFinding(clearSelection)
        End Sub

    End Module

    Public Class JavascriptResponse
        Public Property Success As Boolean
        Public Property Result As Object
        Public Property Message As String
    End Class

    Public Class JavascriptException
    End Class

    Public Class BindingOptions
        Public Property CamelCaseJavascriptNames As Boolean = True
    End Class

    Public Interface IBrowserSettings
        Property StandardFontFamily As String
        Property SerifFontFamily As String
        Property SansSerifFontFamily As String
    End Interface

    Public Class BrowserSettings
        Implements IBrowserSettings
        Public Property StandardFontFamily As String Implements IBrowserSettings.StandardFontFamily
        Public Property SerifFontFamily As String Implements IBrowserSettings.SerifFontFamily
        Public Property SansSerifFontFamily As String Implements IBrowserSettings.SansSerifFontFamily
    End Class

#Region "Handler interfaces"

    Public Interface IKeyboardHandler
        Function OnPreKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean, ByRef isKeyboardShortcut As Boolean) As Boolean
        Function OnKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean) As Boolean
    End Interface

    Public Interface ILoadHandler
        Sub OnLoadingStateChange(chromiumWebBrowser As IWebBrowser, loadingStateChangedArgs As LoadingStateChangedEventArgs)
        Sub OnFrameLoadStart(chromiumWebBrowser As IWebBrowser, frameLoadStartArgs As FrameLoadStartEventArgs)
        Sub OnFrameLoadEnd(chromiumWebBrowser As IWebBrowser, frameLoadEndArgs As FrameLoadEndEventArgs)
        Sub OnLoadError(chromiumWebBrowser As IWebBrowser, loadErrorArgs As LoadErrorEventArgs)
    End Interface

    Public Interface IRenderProcessMessageHandler
        Sub OnContextCreated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame)
        Sub OnContextReleased(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame)
        Sub OnFocusedNodeChanged(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, node As IDomNode)
        Sub OnUncaughtException(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, exception As JavascriptException)
    End Interface

    Public Interface IRequestHandler
        Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean
        Function OnOpenUrlFromTab(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean) As Boolean
        Function OnCertificateError(chromiumWebBrowser As IWebBrowser, browser As IBrowser, errorCode As CefErrorCode, requestUrl As String, sslInfo As ISslInfo, callback As IRequestCallback) As Boolean
        Sub OnPluginCrashed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, pluginPath As String)
        Function OnSelectClientCertificate(chromiumWebBrowser As IWebBrowser, browser As IBrowser, isProxy As Boolean, host As String, port As Integer, certificates As X509Certificate2Collection, callback As ISelectClientCertificateCallback) As Boolean
        Sub OnRenderProcessTerminated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, status As CefTerminationStatus)
        Function OnQuotaRequest(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, newSize As Long, callback As IRequestCallback) As Boolean
        Sub OnRenderViewReady(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
        Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
        Function GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean
    End Interface

    Public Interface IDisplayHandler
        Sub OnAddressChanged(chromiumWebBrowser As IWebBrowser, addressChangedArgs As AddressChangedEventArgs)
        Function OnAutoResize(chromiumWebBrowser As IWebBrowser, browser As IBrowser, newSize As Structs.Size) As Boolean
        Sub OnTitleChanged(chromiumWebBrowser As IWebBrowser, titleChangedArgs As TitleChangedEventArgs)
        Sub OnFaviconUrlChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, urls As IList(Of String))
        Sub OnFullscreenModeChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, fullscreen As Boolean)
        Sub OnLoadingProgressChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, progress As Double)
        Function OnTooltipChanged(chromiumWebBrowser As IWebBrowser, ByRef text As String) As Boolean
        Sub OnStatusMessage(chromiumWebBrowser As IWebBrowser, statusMessageArgs As StatusMessageEventArgs)
        Function OnConsoleMessage(chromiumWebBrowser As IWebBrowser, consoleMessageArgs As ConsoleMessageEventArgs) As Boolean
        Sub OnDocumentAvailableInMainFrame(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
    End Interface

    Public Interface IBrowserProcessHandler
        Sub OnContextInitialized()
        Sub OnScheduleMessagePumpWork(delay As Long)
    End Interface

    Public Interface ILifeSpanHandler
        Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean, popupFeatures As IPopupFeatures, windowInfo As IWindowInfo, browserSettings As IBrowserSettings, ByRef noJavascriptAccess As Boolean, ByRef newBrowser As IWebBrowser) As Boolean
        Sub OnAfterCreated(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
        Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean
        Sub OnBeforeClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
    End Interface

    Public Interface IDownloadHandler
        Sub OnBeforeDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IBeforeDownloadCallback)
        Sub OnDownloadUpdated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IDownloadItemCallback)
    End Interface

    Public Interface IContextMenuHandler
        Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel)
        Function OnContextMenuCommand(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, commandId As CefMenuCommand, eventFlags As CefEventFlags) As Boolean
        Sub OnContextMenuDismissed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame)
        Function RunContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel, callback As IRunContextMenuCallback) As Boolean
    End Interface

    Public Interface IFindHandler
        Sub OnFindResult(chromiumWebBrowser As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, selectionRect As Structs.Rect, activeMatchOrdinal As Integer, finalUpdate As Boolean)
    End Interface

#End Region

#Region "Handler parameter types"

    Public Class DownloadItem
        Public Property SuggestedFileName As String
        Public Property MimeType As String
        Public Property IsComplete As Boolean
    End Class

    Public Interface IBeforeDownloadCallback
        Inherits IDisposable
        Sub [Continue](downloadPath As String, showDialog As Boolean)
    End Interface

    Public Interface IDownloadItemCallback
        Inherits IDisposable
    End Interface

    Public Interface IMenuModel
        Function Clear() As Boolean
    End Interface

    Public Interface IContextMenuParams
    End Interface

    Public Interface IRunContextMenuCallback
        Inherits IDisposable
    End Interface

    Public Interface IRequestCallback
        Inherits IDisposable
    End Interface

    Public Interface IAuthCallback
        Inherits IDisposable
    End Interface

    Public Interface ISelectClientCertificateCallback
        Inherits IDisposable
    End Interface

    Public Interface ISslInfo
    End Interface

    Public Interface IResourceRequestHandler
    End Interface

    Public Interface IPopupFeatures
    End Interface

    Public Interface IWindowInfo
    End Interface

    Public Interface IDomNode
    End Interface

#End Region

#Region "Event arguments"

    Public Class LoadingStateChangedEventArgs
        Inherits EventArgs
        Public Sub New(browser As IBrowser, isLoading As Boolean)
            Me.Browser = browser
            Me.IsLoading = isLoading
        End Sub
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property IsLoading As Boolean
    End Class

    Public Class FrameLoadStartEventArgs
        Inherits EventArgs
    End Class

    Public Class FrameLoadEndEventArgs
        Inherits EventArgs
    End Class

    Public Class LoadErrorEventArgs
        Inherits EventArgs
    End Class

    Public Class AddressChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class TitleChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class StatusMessageEventArgs
        Inherits EventArgs
        Public Sub New(value As String)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As String
    End Class

    Public Class ConsoleMessageEventArgs
        Inherits EventArgs
        Public Sub New(message As String)
            Me.Message = message
        End Sub
        Public ReadOnly Property Message As String
    End Class

#End Region

#Region "Enums"

    Public Enum KeyType
        RawKeyDown
        KeyDown
        KeyUp
    End Enum

    <Flags>
    Public Enum CefEventFlags
        None = 0
        ShiftDown = 2
        ControlDown = 4
        AltDown = 8
    End Enum

    Public Enum LogSeverity
        Fatal
    End Enum

    Public Enum CefErrorCode
        None = 0
    End Enum

    Public Enum WindowOpenDisposition
        Unknown
    End Enum

    Public Enum CefTerminationStatus
        AbnormalTermination
    End Enum

    Public Enum CefMenuCommand
        NotFound = -1
    End Enum

#End Region

End Namespace

Namespace CefSharp.Structs

    Public Structure Size
        Public Sub New(width As Integer, height As Integer)
            Me.Width = width
            Me.Height = height
        End Sub
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
    End Structure

    Public Structure Rect
        Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
    End Structure

End Namespace

Namespace CefSharp.Internals

    ''' <summary>The objects bound for a browser's page script, by name.</summary>
    Public Class JavascriptObjectRepository

        Private ReadOnly _objects As New Dictionary(Of String, Object)

        ''' <summary>Raised when page script asks for an object that is not bound yet.</summary>
        Public Event ResolveObject As EventHandler(Of CefSharp.Event.JavascriptBindingEventArgs)

        Public Function IsBound(name As String) As Boolean
            SyncLock _objects
                Return _objects.ContainsKey(name)
            End SyncLock
        End Function

        Public Sub Register(name As String, objectToBind As Object, Optional isAsync As Boolean = False, Optional options As BindingOptions = Nothing)
            SyncLock _objects
                If _objects.ContainsKey(name) Then Throw New ArgumentException($"An object named '{name}' is already bound.", NameOf(name))
                _objects.Add(name, objectToBind)
            End SyncLock
        End Sub

        Public Function UnRegister(name As String) As Boolean
            SyncLock _objects
                Return _objects.Remove(name)
            End SyncLock
        End Function

        ''' <summary>
        ''' The stand-in's entry for what a page's CefSharp.BindObjectAsync(name) call does (there is no
        ''' script engine to make that call): asks ResolveObject for the name when it is not bound yet.
        ''' Returns whether the name is bound afterwards.
        ''' </summary>
        Public Function BindObjectFromPage(name As String) As Boolean
            If Not IsBound(name) Then RaiseEvent ResolveObject(Me, New CefSharp.Event.JavascriptBindingEventArgs(Me, name))
            Return IsBound(name)
        End Function

    End Class

End Namespace

Namespace CefSharp.Event

    Public Class JavascriptBindingEventArgs
        Inherits EventArgs
        Public Sub New(objectRepository As CefSharp.Internals.JavascriptObjectRepository, name As String)
            Me.ObjectRepository = objectRepository
            Me.ObjectName = name
        End Sub
        Public ReadOnly Property ObjectRepository As CefSharp.Internals.JavascriptObjectRepository
        Public ReadOnly Property ObjectName As String
    End Class

End Namespace
