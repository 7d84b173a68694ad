' Part of the WebUI class. It opens an external Chrome DevTools window for each of the app's own
' pages once the headless debug browser has loaded the DevTools target listing, and then hides the
' web UI. It also runs JavaScript in the page: it fills an array of modal names for the page
' script to bind, and it sets globals for the cutscene follow-up page and the window state. The
' methods share the debugging port, the page-modal dictionary and the application form.
Imports System.CodeDom
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Diagnostics.Eventing
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters
Imports CefSharp
Imports CefSharp.WinForms
Imports FluentFTP
Imports Newtonsoft.Json
Imports NAudio.CoreAudioApi
Imports System.Runtime.InteropServices
Imports System.IO

Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Globalization.CultureInfo
Imports HtmlAgilityPack

Partial Public Class WebUI

#Region "Debugging"
    ''' <summary>
    ''' The event fires both when a load starts and when it ends, so work only happens once loading
    ''' has finished.
    ''' </summary>
    Private Async Sub _browserHeadlessDebug_LoadingStateChanged(ByVal sender As Object, ByVal e As LoadingStateChangedEventArgs) Handles _browserHeadlessDebug.LoadingStateChanged
        If e.IsLoading Then
            Exit Sub
        End If
        ' Only the DevTools target listing served on the debugging port is handled here. Any
        ' failure to read or parse it skips straight to the hideWebUI call.
        If _browserHeadlessDebug.Address.Contains($":{_debuggingPort}") Then
            Try
                Dim source As String = Await _browserHeadlessDebug.GetBrowser.MainFrame.GetSourceAsync()

                If source IsNot Nothing Then
                    Dim doc As HtmlDocument = New HtmlDocument()
                    doc.LoadHtml(source)
                    ' The browser wraps the returned JSON in a pre element, so the array is read
                    ' from that node's inner HTML, its entities decoded.
                    Dim values As jsonDebuggerEntry() = JsonConvert.DeserializeObject(Of jsonDebuggerEntry())(HtmlEntity.DeEntitize(doc.DocumentNode.SelectSingleNode("//pre").InnerHtml))

                    For Each value In values
                        ' Only targets whose URL uses the app's own page schemes get a debugger
                        ' window.
                        If value.url.Contains("http://eui/") _
                                   OrElse value.url.Contains("http://clr/") _
                                   OrElse value.url.Contains("clr://") Then
                            ' The listing's own /json entry is skipped.
                            If Not value.url.EndsWith("/json") Then
                                Dim chromeDebuggerCacheDir As String = Path.Combine(AppData_root_dir, "debugger_cache")
                                If Not My.Computer.FileSystem.DirectoryExists(chromeDebuggerCacheDir) Then
                                    My.Computer.FileSystem.CreateDirectory(chromeDebuggerCacheDir)
                                End If
                                _debuggerProcess = Process.Start("chrome.exe", $"--app=http://localhost:{_debuggingPort}{value.devtoolsFrontendUrl}  --user-data-dir=""{chromeDebuggerCacheDir}""")
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
            End Try
        End If


        ' This runs even when the address did not match or the listing could not be read.
        runOnUIThread(AddressOf hideWebUI)
    End Sub
#End Region


#Region "JSLib Settings"

    Private Async Sub bindModalHandlers()

        Try
            ' The array is reset first so repeated calls do not pile up entries.
            Await evaluateJavaScript("window._modalsToBind = []")

            For Each val As KeyValuePair(Of String, PageModalData) In _dicPageModals
                ' Each modal adds two entries in order, its bound object name and then its type
                ' name. Any exception stops the remaining pushes silently.
                Await evaluateJavaScript($"window._modalsToBind.push('{getModalBoundObjectName(val.Value.IPageModal)}')")
                Await evaluateJavaScript($"window._modalsToBind.push('{TypeName(val.Value.IPageModal)}')")

            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Backend User Functions"

#End Region

#Region "Request Handling"

    Private Async Sub setGlobalJSVars()
        ' The post-cutscene page is only set when a URL is stored.
        If _cutsceneCompleteURL.Length > 0 Then
            Await evaluateJavaScript($"_e.post_cutscene_page = '{_cutsceneCompleteURL}';")
        End If

        Dim windowedStatus As FormWindowState = FormWindowState.Normal
        ' The form's state is read synchronously on the UI thread, and Normal is kept if nothing
        ' else is read.
        runOnUIThreadSync(Function()
                              windowedStatus = _appForm.WindowState
                              Return Nothing
                          End Function)
        ' Each state sets exactly one of the three flags to true.
        Select Case windowedStatus
            Case FormWindowState.Maximized
                Await evaluateJavaScript("_e.fullScreen = true;_e.windowed = false;_e.minimized = false;")
            Case FormWindowState.Normal
                Await evaluateJavaScript("_e.fullScreen = false;_e.windowed = true;_e.minimized = false;")
            Case FormWindowState.Minimized
                Await evaluateJavaScript("_e.fullScreen = false;_e.windowed = false;_e.minimized = true;")

        End Select
    End Sub

#End Region

#Region "Utility"

#End Region
End Class
