Imports CefSharp
Imports CefSharp.WinForms
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Partial Public Class WebUI
    Implements IRenderProcessMessageHandler, IKeyboardHandler, IContextMenuHandler, IRequestHandler, IDisplayHandler, IDisposable, IBrowserProcessHandler, ILoadHandler, ILifeSpanHandler, IDownloadHandler

    ''' http://magpcss.org/ceforum/viewtopic.php?f=6&t=13413
    Public Async Function evaluateJavaScript_JSON(js As String) As Task(Of String)
        Dim returnVal As JavascriptResponse = Await _browser.EvaluateScriptAsync(js)
        Dim myEUIJSResponse As New JalsaRixJavascriptResponse With {
            .Message = returnVal?.Message,
            .Result = returnVal?.Result,
            .Success = returnVal?.Success
        }
        ' Only Result is serialized; Message and Success are dropped, so a failed script and a
        ' script returning null both yield "null".
        Dim sRet As String = JsonConvert.SerializeObject(myEUIJSResponse.Result)
        Return sRet
    End Function

    ''' http://magpcss.org/ceforum/viewtopic.php?f=6&t=13413
    Public Async Function evaluateJavaScript(Of T)(js As String) As Task(Of T)
        Dim returnVal As JavascriptResponse = Await _browser.EvaluateScriptAsync(js)
        Dim myEUIJSResponse As New JalsaRixJavascriptResponse With {
            .Message = returnVal?.Message,
            .Result = returnVal?.Result,
            .Success = returnVal?.Success
        }
        Dim sRet As String = JsonConvert.SerializeObject(myEUIJSResponse.Result)
        ' The round trip through JSON lets T be any type Json.NET can map the result onto, such as
        ' a class built from a JS object.
        Dim aRet As T = JsonConvert.DeserializeObject(Of T)(sRet)
        Return aRet
    End Function

    ''' http://magpcss.org/ceforum/viewtopic.php?f=6&t=13413
    Public Async Function evaluateJavaScriptScalar(Of T)(js As String) As Task(Of T)
        Dim returnVal As JavascriptResponse = Await _browser.EvaluateScriptAsync(js)
        Dim myEUIJSResponse As New JalsaRixJavascriptResponse With {
            .Message = returnVal?.Message,
            .Result = returnVal?.Result,
            .Success = returnVal?.Success
        }
        ' DirectCast applies no conversion, so the boxed result's runtime type must match T
        ' exactly.
        Dim aRet As T = DirectCast(myEUIJSResponse.Result, T)
        Return aRet
    End Function

    ''' <summary>
    ''' Does nothing while the main frame has no script context; as an Async Sub, callers cannot
    ''' await it or see its errors.
    ''' </summary>
    Public Async Sub ScraperEvaluateJavaScript(script As String)
        If Me.BrowserScrape.CanExecuteJavascriptInMainFrame Then
            Await Me.BrowserScrape.EvaluateScriptAsync(script)
        End If

    End Sub

    Public Async Sub ScraperInjectJQuery()
        'Normally, doing the jquery inject on EVAL_CHANGED and setting a "I've already injected it" throw-away window var 
        '(e.g. "window.finnegan_respawn = true;") would be enough. However, this function is executed from MainWindow, 
        'and for some reason it's getting ran on the very first page navigation rather than on DOM_CONTENTLOADED, so jquery
        'gets injeted before the page has been reset. Anyways, I wasted way too much time on this already, so I'm not installing
        'jquery with these garbage js window var checks. I'm just gonna inject it every time.
        'Also, jquery_inject.js uses jquery comments "/*! ... */" to prevent a process crash with CefSharp when executing on 
        'a page with <script type=module>, which seems to be a design hole in the library. 
        Dim strScript As String
        strScript = Utils.readLocalTextResource("jquery-3.5.0.min.js", True)
        strScript = Utils.readLocalTextResource("jquery_inject.js", True)

        If Me.BrowserScrape.CanExecuteJavascriptInMainFrame = True Then
            Try
                ' Runs only once the browser is initialized, and any script error is swallowed.
                If Me._browserInitialized Then Await Me.BrowserScrape.EvaluateScriptAsync(strScript)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Async Sub bindCurrentActiveHandler()
        If Me._activeHandler IsNot Nothing Then
            ' Page scripts read these window values: first the full bound object name, then the
            ' handler's short type name.
            Await Me.evaluateJavaScript(Of Object)(String.Format("window._activeHandlerBoundObjectName = '{0}'", Me.getActiveHandlerJSBoundObjectName()))
            Await Me.evaluateJavaScript(Of Object)(String.Format("window._activeHandlerBoundObjectNameShort = '{0}'", TypeName(Me._activeHandler)))

        End If
    End Sub

    Private Async Sub bindIncludeHandlers()
        Try
            ' Resetting the array first keeps repeated calls from piling up entries.
            Await Me.evaluateJavaScript(Of Object)("window._includesToBind = []")
            For Each myKVP In Me._dicIncludeHandlers
                ' Each handler pushes a pair, bound name then type name, so two handlers give four
                ' entries.
                Await Me.evaluateJavaScript(Of Object)(String.Format("window._includesToBind.push('{0}')", Me.getIncludeBoundObjectName(myKVP.Value)))
                Await Me.evaluateJavaScript(Of Object)(String.Format("window._includesToBind.push('{0}')", TypeName(myKVP.Value)))
            Next
        Catch ex As Exception
        End Try
    End Sub

    'Don't call this fn if the script injection technique doesn't remove the objects when it's finished running. 
    'This was called in bindHandlers once, but CefSharp, version 75 official release, seems to remove the js references to bound
    '  objects. Since - when trying to delete the object with CefSharp something like "CefSharp.DeleteBoundObject('foo')"
    ' - js would throw error "jse exception TypeError: Cannot read property 'Construct_0' of undefined" most likely because the object
    'was already removed by Cefsharp.
    Private Async Sub unbindPrevObjects()
        Try
            ' A missing or empty dictionary leaves nothing to do.
            If Me._dicUnbindJSObjects IsNot Nothing AndAlso Me._dicUnbindJSObjects.Count > 0 Then
                For Each myKVP In Me._dicUnbindJSObjects
                    Await Me.evaluateJavaScript(Of Object)(String.Format("CefSharp.DeleteBoundObject('{0}');", myKVP.Key))
                    Await Me.evaluateJavaScript(Of Object)(String.Format("CefSharp.RemoveObjectFromCache('{0}');", myKVP.Key))
                Next
                ' Clearing after deletion stops the same names from being removed again on a later
                ' call.
                Me._dicUnbindJSObjects.Clear()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
