Imports System.Runtime.InteropServices.ComTypes
Imports System.Web
Imports CefSharp
Imports CefSharp.Enums
Imports CefSharp.Handler
Imports CefSharp.Internals

Partial Public Class WebUI
    Implements IRenderProcessMessageHandler
    Implements IKeyboardHandler
    Implements IContextMenuHandler
    Implements IRequestHandler
    Implements IDisplayHandler
    Implements IDisposable
    Implements CefSharp.IBrowserProcessHandler
    Implements ILoadHandler
    Implements ILifeSpanHandler
    Implements IDownloadHandler

#Region "Actions"

    ''' <summary>
    ''' Get the HTML content of a HTML DOM element. Includes all child contents.
    ''' </summary>
    ''' <param name="selector">The JQuery selector.</param>
    Public Async Function getHTML(selector As String) As Task(Of Object)
        ' The selector sits between single quotes in the script, so it must not contain a single
        ' quote.
        Dim response As JavascriptResponse = Await _browser.EvaluateScriptAsync($"$('{selector}').html();")
        Return response
    End Function

    Public Async Function getValue(selector As String) As Task(Of JavascriptResponse)
        Dim response As JavascriptResponse = Await _browser.EvaluateScriptAsync($"$('{selector}').val();")
        Return response
    End Function

    ''' <summary>
    ''' Get the CSS attribute of a HTML DOM element.
    ''' </summary>
    ''' <param name="selector">The JQuery selector.</param>
    ''' <param name="attr">The attribute to request.</param>
    Public Async Function getAttr(selector As String, attr As String) As Task(Of JavascriptResponse)
        ' Here the selector and property sit between double quotes, so neither may contain a
        ' double quote.
        Dim response As JavascriptResponse = Await _browser.EvaluateScriptAsync($"jQuery(""{selector}"").css(""{attr}"");")
        Return response
    End Function

    Public Async Function hasClass(selector As String, className As String) As Task(Of Object)
        Dim response As JavascriptResponse = Await _browser.EvaluateScriptAsync($"$('{selector}').hasClass('{className}')")

        Return response
    End Function

    ''' <summary>
    ''' Gets the absolute left coordinates of a element.
    ''' </summary>
    ''' <param name="selector">The JQuery selector.</param>
    Public Async Function getElementPositionAbsolute(selector As String) As Task(Of ElementPos)
        Return Await DOMAnimation.getElementPositionAbsolute(selector)
    End Function

    ''' <summary>
    ''' Get the scroll position of a HTML DOM element.
    ''' </summary>
    ''' <param name="selector">The JQuery selector.</param>
    Public Async Function getScrollPosition(selector As String) As Task(Of Integer)
        Dim script As String = $"$('{selector}').scrollTop()"
        Dim response As Object = Await evaluateJavaScript(script)
        Return response
    End Function

    ''' <summary>
    ''' Get the text of a input element.
    ''' </summary>
    ''' <param name="selector">The JQuery selector.</param>
    Public Async Function getInputText(selector As String) As Task(Of JavascriptResponse)
        ' Runs the same script as getValue.
        Dim response As JavascriptResponse = Await _browser.EvaluateScriptAsync($"$('{selector}').val()")

        Return response
    End Function

    ''' <summary>
    ''' Being Async Sub, this returns to the caller at the first Await, so callers cannot wait for
    ''' the selection to be applied.
    ''' </summary>
    Public Async Sub setDropdownSelection(selector As String, value As Object)
        ' A numeric value, including a numeric string such as "3", is written unquoted so the
        ' script receives a number; any other value is wrapped in single quotes and passed as a
        ' string.
        If IsNumeric(value) Then
            Dim js2 As String = $"_e.dropdownSetSelected('{selector}', {value});"
            Await _browser.EvaluateScriptAsync(js2)
        Else
            Dim js2 As String = $"_e.dropdownSetSelected('{selector}', '{value}');"
            Await _browser.EvaluateScriptAsync(js2)
        End If

    End Sub

    ''' <summary>
    ''' Executes a given JavaScript string and return the response.
    ''' </summary>
    ''' <param name="js">The JavaScript string to run.</param>
    Public Async Function evaluateJavaScript(js As String) As Task(Of Object)
        ' Only the Result is returned; Message and Success are dropped, and a Nothing response
        ' yields a Nothing result.
        Dim response As JavascriptResponse = Await _browser.EvaluateScriptAsync(js)
        Return New JalsaRixJavascriptResponse With {
            .Message = response?.Message,
            .Result = response?.Result,
            .Success = response?.Success
        }.Result
    End Function

#End Region

End Class
