' Stand-in for CefSharp (the Chromium browser for .NET): the settings, scheme registration, resource
' handler, request, handler interfaces, event arguments and enums that JalsaRix's code uses. There
' is no Chromium here; the browser control is in CefSharp.WinForms.vb.
Imports System.Linq
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Namespace CefSharp

    Public Class Cef

        ''' <summary>The settings Initialize was given: the browser control routes URLs by their schemes.</summary>
        Friend Shared Settings As New CefSettings

        ''' <summary>
        ''' This stub only stores the settings and always returns True. CefSharp starts Chromium's
        ''' processes here and returns False when that fails.
        ''' </summary>
        Public Shared Function Initialize(settings As CefSettings) As Boolean
            Cef.Settings = settings
            Return True
        End Function

        ''' <summary>
        ''' Empty in this stub. CefSharp makes the process DPI-aware here.
        ''' </summary>
        Public Shared Sub EnableHighDPISupport()
        End Sub

        Public Shared Function ColorSetARGB(a As UInteger, r As UInteger, g As UInteger, b As UInteger) As UInteger
            Return (a << 24) Or (r << 16) Or (g << 8) Or b
        End Function

        Public Shared Function GetMimeType(extension As String) As String
            Return System.Web.MimeMapping.GetMimeMapping("file." & extension)
        End Function

        ''' <summary>The registration for a URL's scheme and host: one for that domain wins over one for the whole scheme.</summary>
        Friend Shared Function FindScheme(scheme As String, host As String) As CefCustomScheme
            Dim forScheme = Settings.CefCustomSchemes.Where(Function(registered) String.Equals(registered.SchemeName, scheme, StringComparison.OrdinalIgnoreCase))
            Return If(forScheme.FirstOrDefault(Function(registered) String.Equals(registered.DomainName, host, StringComparison.OrdinalIgnoreCase)),
                      forScheme.FirstOrDefault(Function(registered) String.IsNullOrEmpty(registered.DomainName)))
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

        ''' <summary>
        ''' Empty in this stub. CefSharp adds the command-line switches that turn off GPU use.
        ''' </summary>
        Public Sub DisableGpuAcceleration()
        End Sub

        Public Sub RegisterScheme(scheme As CefCustomScheme)
            CefCustomSchemes.Add(scheme)
        End Sub
    End Class

    Public Class CefCustomScheme
        Public Property SchemeName As String
        Public Property DomainName As String
        Public Property SchemeHandlerFactory As ISchemeHandlerFactory
        Public Property IsStandard As Boolean
        Public Property IsSecure As Boolean
    End Class

    Public Interface ISchemeHandlerFactory
        Function Create(browser As IBrowser, frame As IFrame, schemeName As String, request As IRequest) As IResourceHandler
    End Interface

    ''' <summary>What the browser asks of a handler: process the request, then hand over the response.</summary>
    Public Interface IResourceHandler
        Function ProcessRequestAsync(request As IRequest, callback As ICallback) As CefReturnValue
        Property Stream As IO.Stream
        Property MimeType As String
    End Interface

    Public Class ResourceHandler
        Implements IResourceHandler

        Public Property Stream As IO.Stream Implements IResourceHandler.Stream
        Public Property MimeType As String Implements IResourceHandler.MimeType
        Public Property StatusCode As Integer
        Public Property ResponseLength As Long?

        Public Sub New(Optional mimeType As String = "text/html", Optional stream As IO.Stream = Nothing)
            Me.MimeType = mimeType
            Me.Stream = stream
        End Sub

        Public Overridable Function ProcessRequestAsync(request As IRequest, callback As ICallback) As CefReturnValue Implements IResourceHandler.ProcessRequestAsync
            Return CefReturnValue.Continue
        End Function

        Public Shared Function GetMemoryStream(text As String, encoding As Encoding, includePreamble As Boolean) As IO.MemoryStream
            Dim bytes As Byte() = encoding.GetBytes(text)
            If includePreamble Then bytes = encoding.GetPreamble().Concat(bytes).ToArray()
            Return New IO.MemoryStream(bytes)
        End Function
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
        ''' <summary>The element's body as text (Encoding.Default).</summary>
        Public Function GetBody(postDataElement As IPostDataElement, Optional charSet As String = Nothing) As String
            ' This stub ignores charSet and always decodes with Encoding.Default. CefSharp decodes
            ' with the named character set when one is given.
            Return Encoding.Default.GetString(postDataElement.Bytes)
        End Function
    End Module

    ''' <summary>The request the browser stand-in hands to the handlers: its body, if any, is its one post data element.</summary>
    Friend Class StandInRequest
        Implements IRequest, IPostData, IPostDataElement

        Public Sub New(url As String, Optional body As String = Nothing)
            Me.Url = url
            If body IsNot Nothing Then Bytes = Encoding.UTF8.GetBytes(body)
        End Sub

        Public ReadOnly Property Url As String Implements IRequest.Url
        Public ReadOnly Property Bytes As Byte() Implements IPostDataElement.Bytes

        Public ReadOnly Property PostData As IPostData Implements IRequest.PostData
            Get
                Return If(Bytes Is Nothing, Nothing, Me)
            End Get
        End Property

        Public ReadOnly Property Elements As IList(Of IPostDataElement) Implements IPostData.Elements
            Get
                Return New IPostDataElement() {Me}
            End Get
        End Property
    End Class

    ''' <summary>Records the handler's answer; the browser waits on it when the handler answers later.</summary>
    Friend Class StandInCallback
        Implements ICallback

        Public ReadOnly Answered As New ManualResetEventSlim(False)
        Public Property Cancelled As Boolean

        Public Sub [Continue]() Implements ICallback.Continue
            Answered.Set()
        End Sub

        Public Sub Cancel() Implements ICallback.Cancel
            Cancelled = True
            Answered.Set()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Interface IWebBrowser
    End Interface

    Public Interface IBrowser
        ReadOnly Property MainFrame As IFrame
        ReadOnly Property CanGoBack As Boolean
        Sub GoBack()
    End Interface

    Public Interface IFrame
        ReadOnly Property Url As String
        Function GetSourceAsync() As Task(Of String)
    End Interface

    Public Interface IBrowserHost
        Function GetWindowHandle() As IntPtr
        Sub SetFocus(focus As Boolean)
    End Interface

    Public Module WebBrowserExtensions
        Public Sub Find(browser As IWebBrowser, identifier As Integer, searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            ' This stub drops matchCase, so its search always ignores case. CefSharp passes the
            ' flag to Chromium's find.
            CType(browser, WinForms.ChromiumWebBrowser).FindText(identifier, searchText, forward, findNext)
        End Sub

        Public Sub StopFinding(browser As IWebBrowser, clearSelection As Boolean)
            ' This stub ignores clearSelection. CefSharp uses the flag to decide whether to keep
            ' or clear the selected match.
            CType(browser, WinForms.ChromiumWebBrowser).StopFinding()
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
        Public Property CamelCaseJavascriptNames As Boolean
    End Class

    Public Interface IBrowserSettings
    End Interface

    Public Class BrowserSettings
        Public Property StandardFontFamily As String
        Public Property SerifFontFamily As String
        Public Property SansSerifFontFamily As String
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
        Public ReadOnly Property Value As String
    End Class

    Public Class ConsoleMessageEventArgs
        Inherits EventArgs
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
        Public Width, Height As Integer
    End Structure

    Public Structure Rect
        Public X, Y, Width, Height As Integer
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

        Public Sub Register(name As String, objectToBind As Object, isAsync As Boolean, options As BindingOptions)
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
        ''' The stand-in's entry for a page's CefSharp.BindObjectAsync(name) (no script engine makes it):
        ''' asks ResolveObject for a name not bound yet; whether it is bound afterwards.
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
