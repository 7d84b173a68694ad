Imports CefSharp

''' <summary>When implemented by a class, the class can respond to AJAX Requests from the page using ajaxCallTo(api)</summary>
Public Interface IAJAXResponder
    ''' <summary>
    ''' The page names the target with the api argument to ajaxCallTo; whatever object this
    ''' returns is the reply to that request.
    ''' </summary>
    Function handleAJAX(webUI As WebUI, api As String, method As String, uriPath As String, ByVal JSONParams As Object) As Object
End Interface

''' <summary>When implemented by a class, the class can change the request HTTP headers. Also a class must implement this interface to change the queryStringParams</summary>
Public Interface IPageHandler

    ''' <summary>This occurs when the frame begins loading, any given chance to alter the query string before the page begins to load</summary>
    Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
    ''' <summary>This occurs right after the V8ContextCreated event on WebUI. Useful for registering WebUI bound callbacks </summary>
    '''  <remarks>This cannot be done to in V8ContexCreated event since that comes before the onload event - the WebUI object does not exist yet
    ''' </remarks>
    Sub JavaScriptContextCreated(webui As WebUI)

    ''' <summary>Occurs when all (including child) frames have been created</summary>
    ''' <param name="queryStringParams">The query stirng paramaters attached to the URL</param>
    ''' <remarks>Note this is the query string that was on the web browser - occuring after OnLoadStart so the paramater variables can be altered</remarks>
    Sub OnLoadEnd(webui As WebUI, queryStringParams As Specialized.NameValueCollection)

    ''' <summary>
    ''' Cleans up the class when the webpage is closed or navigated away from.
    ''' </summary>
    Sub CloseDown(webui As WebUI)

    '''<summary>Occurs when no URL navigation has yet occured (as opposed to queryUnload which prevents your current page leaving)</summary>
    Sub QueryUnload(webui As WebUI, ByRef cancel As Boolean)

    ''' <summary>
    ''' The Boolean result and the ByRef content together report whether this handler produced
    ''' something for resourceName, and what it produced.
    ''' </summary>
    Function OnDYNURLRequest(resourceName As String, queryStringParams As Dictionary(Of String, Object), ByRef content As Object) As Boolean
    ''' <summary>
    ''' This works like OnDYNURLRequest, but is keyed by a tag name and its attributes rather
    ''' than by a resource name and query string.
    ''' </summary>
    Function OnDynamicTagRequest(tagName As String, attributes As Dictionary(Of String, Object), ByRef content As Object) As Boolean
End Interface

''' <summary>
''' This has the same load, script-context and close steps as IPageHandler, but no QueryUnload
''' veto and no dynamic URL or tag hooks.
''' </summary>
Public Interface IPageIncludeHandler

    ''' <summary>This occurs when the frame begins loading, any given chance to alter the query string before the page begins to load</summary>
    Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
    ''' <summary>This occurs right after the V8ContextCreated event on WebUI. Useful for registering WebUI bound callbacks </summary>
    '''  <remarks>This cannot be done to in V8ContexCreated event since that comes before the onload event - the WebUI object does not exist yet
    ''' </remarks>
    Sub JavaScriptContextCreated(webui As WebUI)
    ''' <summary>Occurs when all (including child) frames have been created</summary>
    ''' <param name="queryStringParams">The query stirng paramaters attached to the URL</param>
    ''' <remarks>Note this is the query string that was on the web browser - occuring after OnLoadStart so the paramater variables can be altered</remarks>
    Sub OnLoadEnd(webui As WebUI, queryStringParams As Specialized.NameValueCollection)

    ''' <summary>
    ''' Cleans up the class when the webpage is closed or navigated away from.
    ''' </summary>
    Sub CloseDown(webui As WebUI)

End Interface

Public Interface ICustomPageBackground
    ''' <summary>When implemented by a page handler request background be displayed/fetched from URL</summary>
    ''' <returns>the url to an image/resource. Return nothing or empty string to revert to default</returns>
    ''' <remarks>Typically you want to return a DYNURL from the event</remarks>
    Function getBackgroundURL() As String
End Interface

''' <summary>
''' Every show and close call passes the host page's active handler, so a modal can act on the
''' page that opened it.
''' </summary>
Public Interface IPageModal

    Sub OnHostPageLoad(webui As WebUI, activePageHandler As IPageHandler)
    Sub OnHostPageCloseDown(webui As WebUI)
    Sub OnShow(webui As WebUI, activePageHandler As IPageHandler, params As Object)
    ''' <summary>
    ''' Unlike OnShow's free-form params, this receives the query string of the link that opened
    ''' the modal.
    ''' </summary>
    Sub OnShowFromLink(webui As WebUI, activePageHandler As IPageHandler, quueryStringParams As Dictionary(Of String, Object))
    Sub OnClose(webui As WebUI, activePageHandler As IPageHandler)
End Interface

Public Interface IHotKeyHandler
    Function HandleHotKey(webui As WebUI, windowsKeyCode As Integer) As Boolean
End Interface

Public Interface IScraper
    Sub PageLoadComplete(url As String)
End Interface
