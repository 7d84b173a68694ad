Imports System.Collections.Concurrent
Imports System.Threading
Imports CefSharp.WinForms

''' <summary>
''' The app window for the tests that need one: one EUIAppForm for the whole run (the engine is
''' one per process), started on its own UI thread with the test assembly as the app. Pages are
''' the test assembly's embedded pages/*.html; page handlers record their calls in Calls.
''' </summary>
Public NotInheritable Class TestApp
    Public Const AppName As String = "JalsaRix Tests"
    Public Shared ReadOnly Calls As New ConcurrentQueue(Of String)
    Private Shared _form As EUIAppForm
    ''' <summary>What was recorded while the window started, up to the start page's OnLoadEnd.</summary>
    Public Shared StartCalls As String()
    Public Shared StartDocument As String
    Private Shared ReadOnly _started As New ManualResetEventSlim

    Public Shared Sub Record(entry As String)
        Calls.Enqueue(entry)
    End Sub

    ''' <summary>The calls recorded since the last Clear, in order.</summary>
    Public Shared Function Recorded() As String()
        Return Calls.ToArray()
    End Function

    Public Shared Sub Clear()
        Dim item As String = Nothing
        While Calls.TryDequeue(item)
        End While
    End Sub

    Public Shared Function Form() As EUIAppForm
        SyncLock Calls
            If _form Is Nothing Then
                Dim ui As New Thread(Sub()
                                         _form = New EUIAppForm(New EUIAppSettings With {.appName = AppName, .startPage = "start.html", .supressAUStartUpLogo = True, .enableWebScrapingEngine = True, .ajaxResponder = New ScAjax, .allowF5Refresh = True, .allowBackSpaceKey = True})
                                         AddHandler _form.WebUI_Initialized, Sub(w) Record("WebUI_Initialized " & (w Is _form.WebUI).ToString())
                                         _started.Set()
                                         _form.Run()
                                     End Sub)
                ui.SetApartmentState(ApartmentState.STA)
                ui.IsBackground = True
                ui.Start()
                _started.Wait()
                Assert.True(WaitFor(Function() Recorded().Contains("Start.OnLoadEnd")), "the start page did not load")
                StartCalls = Recorded()
                StartDocument = Browser().GetBrowser().MainFrame.GetSourceAsync().Result
            End If
        End SyncLock
        Return _form
    End Function

    Public Shared ReadOnly Property WebUI As WebUI
        Get
            Return Form().WebUI
        End Get
    End Property

    ''' <summary>The main browser: the first one WebUI puts on the form.</summary>
    Public Shared Function Browser() As ChromiumWebBrowser
        Dim f = Form()
        Return OnUI(Function() f.Controls.OfType(Of ChromiumWebBrowser)().First())
    End Function

    Public Shared Function OnUI(Of T)(code As Func(Of T)) As T
        Return CType(Form().Invoke(code), T)
    End Function

    ''' <summary>
    ''' Goes to a page and waits until its handler's OnLoadEnd has been recorded and the page was told
    ''' it shows (eui_on_show, sent a moment after OnLoadEnd).
    ''' </summary>
    Public Shared Sub Navigate(page As String, handlerName As String)
        Clear()
        Dim sent = Browser().ExecutedScripts.Count
        WebUI.GoToPage(page)
        Assert.True(WaitFor(Function() Recorded().Contains(handlerName & ".OnLoadEnd")), $"{page} did not load")
        WaitFor(Function() Browser().ExecutedScripts.Skip(sent).Contains("$(document).trigger('eui_on_show', 'true');"), 5)
    End Sub

    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function
End Class

''' <summary>A page handler that records each step of its page's life in TestApp.Calls.</summary>
Public Class RecordingPage
    Inherits BasePageHandler

    Public Overrides Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        TestApp.Record($"{Me.GetType().Name}.OnLoadStart")
    End Sub
    Public Overrides Sub JavaScriptContextCreated(webui As WebUI)
        TestApp.Record($"{Me.GetType().Name}.JavaScriptContextCreated")
    End Sub
    Public Overrides Sub OnLoadEnd(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        TestApp.Record($"{Me.GetType().Name}.OnLoadEnd")
    End Sub
End Class

Public Class Start
    Inherits RecordingPage
End Class

''' <summary>A page modal that does nothing; the tests' quiet modals inherit it.</summary>
Public Class PlainModal
    Implements IPageModal
    Public Sub OnHostPageLoad(webui As WebUI, activePageHandler As IPageHandler) Implements IPageModal.OnHostPageLoad
    End Sub
    Public Overridable Sub OnHostPageCloseDown(webui As WebUI) Implements IPageModal.OnHostPageCloseDown
    End Sub
    Public Sub OnShow(webui As WebUI, activePageHandler As IPageHandler, params As Object) Implements IPageModal.OnShow
    End Sub
    Public Sub OnShowFromLink(webui As WebUI, activePageHandler As IPageHandler, queryStringParams As Dictionary(Of String, Object)) Implements IPageModal.OnShowFromLink
    End Sub
    Public Sub OnClose(webui As WebUI, activePageHandler As IPageHandler) Implements IPageModal.OnClose
    End Sub
End Class
