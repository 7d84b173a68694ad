' Connects the CefSharp browser to the WebUI class by implementing its display, life-span, load,
' download and browser-process handler interfaces. Most of these callbacks do nothing, return the
' value that leaves CefSharp's default behaviour in place, or only print to the debug output. The
' real work goes to whichever object sits in _activeHandler: an IScraper hears about finished page
' loads, and a BasePageHandler decides whether downloads go ahead and whether the browser is shown
' once the splash goes. Other members toggle a warning strip through injected JavaScript, maximize
' the form, and read jQuery data from the page.
Imports System.Runtime.InteropServices
Imports CefSharp
Imports CefSharp.Internals
Imports CefSharp.Web
Imports CefSharp.WinForms
Imports Newtonsoft.Json
Imports Microsoft.Win32

Partial Public Class WebUI
    Implements IRenderProcessMessageHandler
    Implements IKeyboardHandler
    Implements IContextMenuHandler
    Implements IRequestHandler
    Implements IDisplayHandler
    Implements IDisposable
    Implements IBrowserProcessHandler
    Implements ILoadHandler
    Implements ILifeSpanHandler
    Implements IDownloadHandler

    '*****************************************************************
    '* WebUI Object
    '* This is the chromium instance within the application 
    '*****************************************************************

#Region "Variables"

#End Region


#Region "Show SystemWarning Bar"
    ''' <summary>
    ''' Runs only when a Fomantic UI version and a UI framework are in use. The JavaScript checks
    ''' its own visible flag first because transition('fade') toggles visibility, so a second call
    ''' would hide the strip again. It then reports the change back to .NET through _webUI.
    ''' </summary>
    Private Sub ShowSystemWarningStrip()
        If _fomanticUIVersion <> FomanticUIVersions.fui_NO_FomanticUI AndAlso Not _noUIFramework Then
            executeJavaScript(<js>if (!_e.sysytemWarningStripVisible) {$('.system-warning-strip.message').transition('fade');_e.sysytemWarningStripVisible = true;_webUI.SystemWarningStripShown();}</js>.Value)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors ShowSystemWarningStrip: the flag check keeps the fade toggle from showing a strip
    ''' that is already hidden.
    ''' </summary>
    Private Sub HideSystemWarningStrip()
        If _fomanticUIVersion <> FomanticUIVersions.fui_NO_FomanticUI AndAlso Not _noUIFramework Then
            executeJavaScript(<js>if (_e.sysytemWarningStripVisible) {$('.system-warning-strip.message').transition('fade');_e.sysytemWarningStripVisible = false;_webUI.SystemWarningStripHidden();}</js>.Value)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Only records the dismissal and marks the strip as not visible; no fade script runs from
    ''' here.
    ''' </summary>
    Public Sub UserDismissedRezWarning()
        '' User dismissed the warn strip
        _userDismissedRezWarning = True
        _systemWarningStripIsVisible = False
    End Sub

#Region "Interface Events"

    Friend Class PageModalData
        ''' <summary>
        ''' Defaults to False, so ESC cancels a modal page only when this is set explicitly.
        ''' </summary>
        Public AllowUserCancelWithESC As Boolean = False
        Public FullName As String = ""
        Public TypeName As String = ""
        Public IPageModal As IPageModal = Nothing
    End Class

    Private Class PendingConsoleMessage
        ''' <summary>
        ''' Starts as an empty message at log level, so a message never holds a null text or an
        ''' unset type.
        ''' </summary>
        Public Sub New()
            msg = ""
            typ = ConsoleMsg.eui_Log
        End Sub

        Public Property msg As String
        Public Property typ As ConsoleMsg
    End Class

    ''' <summary>
    ''' Its properties match the fields of each entry that Chromium's remote-debugging /json listing
    ''' returns, which ScraperEntryPoint loads.
    ''' </summary>
    Private Class jsonDebuggerEntry
        Public Property description As String
        Public Property devtoolsFrontendUrl As String
        Public Property id As String
        Public Property title As String
        Public Property [type] As String
        Public Property url As String
        Public Property webSocketDebuggerUrl As String
    End Class

    ''' <summary>
    ''' Holds a control's position, size and font together, so all three can be captured and set
    ''' again as one unit.
    ''' </summary>
    Private Class ControlBaseCoords
        Public x As Integer
        Public y As Integer
        Public w As Integer
        Public h As Integer
        Public font_size As Single
        Public font_family As FontFamily
        Public font_style As FontStyle
    End Class

    Private Class EUIMouseEvent
        Public x As Integer = 0
        Public y As Integer = 0

        Public Sub New(x As Integer, y As Integer)
            Me.x = x
            Me.y = y
        End Sub
    End Class

#Region "ChromiumWebBrowser Interfaces"

#Region "IWebBrowser Events"

#Region "Page"

#End Region

#Region "Display"

    Public Sub OnAddressChanged(chromiumWebBrowser As IWebBrowser, addressChangedArgs As AddressChangedEventArgs) Implements IDisplayHandler.OnAddressChanged
    End Sub

#Region "ResizeHandler"
    ''' <summary>
    ''' Returning False leaves auto-resize to CefSharp's default handling.
    ''' </summary>
    Public Function OnAutoResize(chromiumWebBrowser As IWebBrowser, browser As IBrowser, newSize As Structs.Size) As Boolean Implements IDisplayHandler.OnAutoResize
        Return False
    End Function
#End Region


    Public Sub OnTitleChanged(chromiumWebBrowser As IWebBrowser, titleChangedArgs As TitleChangedEventArgs) Implements IDisplayHandler.OnTitleChanged
    End Sub

    Public Sub OnFaviconUrlChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, urls As IList(Of String)) Implements IDisplayHandler.OnFaviconUrlChange
    End Sub

    Public Sub OnFullscreenModeChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, fullscreen As Boolean) Implements IDisplayHandler.OnFullscreenModeChange
    End Sub

    Public Sub OnLoadingProgressChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, progress As Double) Implements IDisplayHandler.OnLoadingProgressChange
    End Sub

    ''' <summary>
    ''' Returning False lets Chromium show the tooltip itself.
    ''' </summary>
    Public Function OnTooltipChanged(chromiumWebBrowser As IWebBrowser, ByRef text As String) As Boolean Implements IDisplayHandler.OnTooltipChanged
        Return False
    End Function

    Public Sub OnStatusMessage(chromiumWebBrowser As IWebBrowser, statusMessageArgs As StatusMessageEventArgs) Implements IDisplayHandler.OnStatusMessage
        Debug.Print(statusMessageArgs.Value)
    End Sub

    ''' <summary>
    ''' Debug.Print writes only in debug builds; returning False keeps Chromium's own console output
    ''' as well.
    ''' </summary>
    Public Function OnConsoleMessage(chromiumWebBrowser As IWebBrowser, consoleMessageArgs As ConsoleMessageEventArgs) As Boolean Implements IDisplayHandler.OnConsoleMessage
        Debug.Print(consoleMessageArgs.Message)
        Return False
    End Function
#End Region


#Region "IKeyboardHandler Events"
#End Region

#Region "ContextMenu Events "
#End Region

#Region "IRequest Events"

    Public Sub OnContextInitialized() Implements IBrowserProcessHandler.OnContextInitialized
    End Sub

    Public Sub OnScheduleMessagePumpWork(delay As Long) Implements IBrowserProcessHandler.OnScheduleMessagePumpWork
    End Sub

    Public Sub OnFrameLoadStart(chromiumWebBrowser As IWebBrowser, frameLoadStartArgs As FrameLoadStartEventArgs) Implements ILoadHandler.OnFrameLoadStart
    End Sub

    Public Sub OnFrameLoadEnd(chromiumWebBrowser As IWebBrowser, frameLoadEndArgs As FrameLoadEndEventArgs) Implements ILoadHandler.OnFrameLoadEnd
    End Sub

    Public Sub OnLoadError(chromiumWebBrowser As IWebBrowser, loadErrorArgs As LoadErrorEventArgs) Implements ILoadHandler.OnLoadError
    End Sub

    ''' <summary>
    ''' Returning True cancels the popup, so no new window or browser is made for targetUrl; the URL
    ''' is only printed.
    ''' </summary>
    Public Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, _
                                  targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, _
                                  userGesture As Boolean, popupFeatures As IPopupFeatures, windowInfo As IWindowInfo, _
                                  browserSettings As IBrowserSettings, ByRef noJavascriptAccess As Boolean, _
                                  ByRef newBrowser As IWebBrowser) As Boolean Implements ILifeSpanHandler.OnBeforePopup
        Debug.Print("OnBeforePopup : " & targetUrl)

        Return True
    End Function

    Public Sub OnAfterCreated(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements ILifeSpanHandler.OnAfterCreated
        Debug.Print("OnAfterCreated")
    End Sub

    ''' <summary>
    ''' Returning False lets the browser close in the normal way.
    ''' </summary>
    Public Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean Implements ILifeSpanHandler.DoClose
        Debug.Print("DoClose")
        Return False
    End Function

    Public Sub OnBeforeClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements ILifeSpanHandler.OnBeforeClose
        Debug.Print("OnBeforeClose")
    End Sub

    ''' <summary>
    ''' Acts only once loading has finished and the active handler is an IScraper. jQuery is
    ''' injected before PageLoadComplete so that scraper code can rely on $, but not into
    ''' about:blank.
    ''' </summary>
    Private Sub BrowserScrape_LoadingStateChanged(sender As Object, e As LoadingStateChangedEventArgs) Handles BrowserScrape.LoadingStateChanged
        If (Not e.IsLoading) Then
            If (Not _activeHandler Is Nothing) Then
                If (TypeOf _activeHandler Is IScraper) Then
                    If (_scraperInjectJQuery) Then
                        If (e.Browser.MainFrame.Url <> "about:blank") Then
                            ScraperInjectJQuery()
                        End If
                    End If

                    CType(_activeHandler, IScraper).PageLoadComplete(e.Browser.MainFrame.Url)
                End If
            End If
        End If
    End Sub

#End Region

#Region "IDownloadHandler Events"

    ''' <summary>
    ''' The download continues only when the handler, a BasePageHandler, returns True. Otherwise
    ''' Continue is never called and nothing is saved.
    ''' </summary>
    Public Sub OnBeforeDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IBeforeDownloadCallback) Implements IDownloadHandler.OnBeforeDownload
        ' Whatever this holds after the handler call becomes both the item's name and the save
        ' path passed to Continue.
        Dim suggestedFileName As String = ""


        If (TypeOf _activeHandler Is BasePageHandler) Then
            If (CType(_activeHandler, BasePageHandler).OnBeforeDownload(Me, suggestedFileName)) Then
                ' The Using block disposes the callback once Continue has been called.
                Using (callback)
                    downloadItem.SuggestedFileName = suggestedFileName
                    downloadItem.MimeType = "text/csv" ''CSV FileType
                    ' With showDialog False the file is saved straight to the suggested name, with
                    ' no save prompt.
                    callback.[Continue](downloadItem.SuggestedFileName, showDialog:=False)
                End Using
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called many times during a download; the handler is told only once IsComplete is set, and
    ''' gets the same SuggestedFileName that OnBeforeDownload set.
    ''' </summary>
    Public Sub OnDownloadUpdated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IDownloadItemCallback) Implements IDownloadHandler.OnDownloadUpdated
        If (downloadItem.IsComplete) Then
            If (TypeOf _activeHandler Is BasePageHandler) Then
                CType(_activeHandler, BasePageHandler).OnDownloadComplete(Me, downloadItem.SuggestedFileName)
            End If
        End If
    End Sub

#End Region

#End Region

#Region "IDocumentAvailableInMainFrame "
    Public Sub OnDocumentAvailableInMainFrame(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements IDisplayHandler.OnDocumentAvailableInMainFrame
    End Sub
#End Region


#End Region
#End Region

#Region "Resize Browser + Form"

    ''' <summary>
    ''' Equals 16 divided by 9, the ratio of a 1920 by 1080 screen.
    ''' </summary>
    Private Const ASPECT_RATIO_REQUIRED As Decimal = 1.7777777777777777777777777778D

#End Region

#Region "ScreenShot"

#End Region

#Region "Back"
#End Region

#Region "Splash"

    ''' <summary>
    ''' Acts only when the splash has already had its turn or no splash exists. In that case a
    ''' non-BasePageHandler always shows the browser, while a BasePageHandler shows it only when
    ''' AutoShowPageOnLoad is True.
    ''' </summary>
    Private Sub initializeUIRemoveSplash()
        If (_browserSplashShown OrElse _browserSplash Is Nothing) Then
            If (Not _activeHandler Is Nothing) AndAlso (TypeOf _activeHandler Is BasePageHandler) Then
                If (CType(_activeHandler, BasePageHandler).AutoShowPageOnLoad) Then
                    Me.showBrowser()
                End If
            Else
                Me.showBrowser()
            End If
        End If
    End Sub
#End Region

    Private Sub ScraperEntryPoint()
        runOnUIThread(New invokeUIThread(Function()

                                             _browserHeadlessDebug.Load(String.Format("http://localhost:{0}/json", _debuggingPort))

                                             Return True
                                         End Function))
    End Sub


    Private Sub showWebUI()
        ' The True argument is passed to fireJSEvent along with the eui_on_show event name.
        fireJSEvent("eui_on_show", True)
    End Sub

#Region "Form Resize"
    ''' <summary>
    ''' Maximizes first, then updates the UI for the new resolution, pumps messages, and only then
    ''' runs the resize-end handling, so that handling sees the maximized size.
    ''' </summary>
    Private Function maximizeFormAndUpdateUI()
        _appForm.WindowState = FormWindowState.Maximized
        updateUIWithCurrentResolution(True, False)
        messagePumpAll(1)
        handleResizeEnd()
    End Function
#End Region


#Region "Maximize"

    Private Function maximizeForm()
        ' The check skips setting WindowState when the form is already maximized.
        If (Me._appForm.WindowState <> FormWindowState.Maximized) Then
            Me._appForm.WindowState = FormWindowState.Maximized
        End If
    End Function
#End Region


    Private Sub hideWebUI()
        ' Hides only the headless debug browser control.
        Me._browserHeadlessDebug.Visible = False
    End Sub

#Region "PageLoadComplete"


    ''' <summary>The splash has had its time: it goes, and the page shows.</summary>
    Private Sub navigateAfterSplash(args As Object)
        ' The args value is not used; this only runs PageLoaded.
        PageLoaded()
    End Sub

    Private Sub PageLoaded()
        ' The splash is hidden on the UI thread. Unless alwaysShowBrowserOnPageLoad is True, the
        ' wait view is brought to the front so it covers the page until showBrowser runs.
        runOnUIThread(New invokeUIThread(Sub()
                                             If (Not _browserSplash Is Nothing) Then
                                                 Me._browserSplash.Visible = False
                                                 Me._browserSplash.SendToBack()
                                                 Me._browserSplash.Hide()
                                             End If

                                             If (Not alwaysShowBrowserOnPageLoad()) Then
                                                 Me._browserWait.BringToFront()
                                             End If
                                         End Sub))

        ' The browser is auto-shown only on the first load; setting _browserSplashShown afterwards
        ' stops later loads from showing it again here.
        If (Not _browserSplashShown) Then
            ' As in initializeUIRemoveSplash, only a BasePageHandler can stop the show.
            If (TypeOf _activeHandler Is BasePageHandler) Then
                If (CType(_activeHandler, BasePageHandler).AutoShowPageOnLoad) Then
                    showBrowser()
                End If
            Else
                showBrowser()
            End If
            _browserSplashShown = True
        End If
    End Sub

#End Region

#Region "Resolutions"
#End Region

#Region "Rez Notes"
#End Region

#Region "Start DEBUG UI"
#End Region

#Region "Hide DEBUG"
#End Region

#Region "Async Injection - Respond Received"
    ''' <summary>
    ''' Returns the JavascriptResponse from EvaluateScriptAsync, not the data value itself, so
    ''' callers read its result. The selector and attr go into the script inside single quotes, so
    ''' neither may contain a single quote.
    ''' </summary>
    Public Async Function getData(selector as String, attr as String) as Task(Of Object)
        Dim jso = await _browser.EvaluateScriptAsync($"$('{selector}').data('{attr}')")

        Return jso
    End Function
#End Region

End Class
