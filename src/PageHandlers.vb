''' <summary>
''' The base of an app's page handlers: every IPageHandler step plus the engine's optional hooks
''' (timers, game loops, animation frames, downloads, title bar, background, history). Each hook
''' does nothing until a page overrides it.
''' </summary>
Public Class BasePageHandler
    Implements IPageHandler

    ''' <summary>Set by the engine each time the page becomes the active handler; keys its saved state.</summary>
    Public instanceID As String = ""
    ''' <summary>False keeps the page hidden after load until the page shows itself.</summary>
    Public Overridable Property AutoShowPageOnLoad As Boolean = True

    Public Overridable Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection) Implements IPageHandler.OnLoadStart
    End Sub
    Public Overridable Sub JavaScriptContextCreated(webui As WebUI) Implements IPageHandler.JavaScriptContextCreated
    End Sub
    Public Overridable Sub OnLoadEnd(webui As WebUI, queryStringParams As Specialized.NameValueCollection) Implements IPageHandler.OnLoadEnd
    End Sub
    Public Overridable Sub CloseDown(webui As WebUI) Implements IPageHandler.CloseDown
    End Sub
    Public Overridable Sub QueryUnload(webui As WebUI, ByRef cancel As Boolean) Implements IPageHandler.QueryUnload
    End Sub
    Public Overridable Function OnDYNURLRequest(resourceName As String, queryStringParams As Dictionary(Of String, Object), ByRef content As Object) As Boolean Implements IPageHandler.OnDYNURLRequest
        Return False
    End Function
    Public Overridable Function OnDynamicTagRequest(tagName As String, attributes As Dictionary(Of String, Object), ByRef content As Object) As Boolean Implements IPageHandler.OnDynamicTagRequest
        Return False
    End Function

    ''' <summary>False stops the back button and Backspace from leaving the page.</summary>
    Public Overridable Function AllowBackNav() As Boolean
        Return True
    End Function
    ''' <summary>A click on an in-page anchor (#name).</summary>
    Public Overridable Sub HashAnchorClick(anchor As String)
    End Sub
    ''' <summary>The page was reached through Back: prev is the handler it had then.</summary>
    Public Overridable Sub PreviousPageState(prev As BasePageHandler)
    End Sub
    ''' <summary>HTML for the custom title bar; "" for none.</summary>
    Public Overridable Function NonClientRender(webUI As WebUI, rect As Rectangle, ByRef backgroundColor As String) As String
        Return ""
    End Function
    ''' <summary>A URL for the page background; "" for none.</summary>
    Public Overridable Function GetBackgroundURL() As String
        Return ""
    End Function
    ''' <summary>True replaces a pre-compose tag's inner HTML with html.</summary>
    Public Overridable Function OnPreComposeRequest(attributes As Dictionary(Of String, Object), ByRef html As String) As Boolean
        Return False
    End Function
    Public Overridable Sub OnActivate(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
    End Sub
    Public Overridable Sub OnDeActivate(webui As WebUI)
    End Sub
    ''' <summary>Each tick of the timer WebUI.ActivateTimer starts.</summary>
    Public Overridable Sub TimerTick(webui As WebUI, elapsedMs As Integer)
    End Sub
    Public Overridable Sub HandleCustomEvent(eventName As String, args As Object)
    End Sub
    Public Overridable Function UseGameLoop30FPS(webui As WebUI) As Boolean
        Return False
    End Function
    Public Overridable Function UseGameLoop60FPS(webui As WebUI) As Boolean
        Return False
    End Function
    Public Overridable Sub GameLoop30FPSCallback(webui As WebUI, delta As Double)
    End Sub
    Public Overridable Sub GameLoop60FPSCallback(webui As WebUI, delta As Double)
    End Sub
    Public Overridable Function UseRequestAnimationFrameCallback(webui As WebUI) As Boolean
        Return False
    End Function
    Public Overridable Sub RequestAnimationFrameCallback(webui As WebUI, timeStamp As Double, deltaMs As Integer)
    End Sub
    ''' <summary>True saves the download under fileName.</summary>
    Public Overridable Function OnBeforeDownload(webui As WebUI, ByRef fileName As String) As Boolean
        Return False
    End Function
    Public Overridable Sub OnDownloadComplete(webui As WebUI, fileName As String)
    End Sub
End Class

''' <summary>The handler of a page that has no class of its own.</summary>
Public Class DefaultPageHandler
    Inherits BasePageHandler
End Class

''' <summary>
''' The base of an include's handler. args holds the attributes of the include tag.
''' </summary>
Public Class BaseIncludeHandler
    Implements IPageIncludeHandler

    Public args As New Dictionary(Of String, Object)

    Public Overridable Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection) Implements IPageIncludeHandler.OnLoadStart
    End Sub
    Public Overridable Sub JavaScriptContextCreated(webui As WebUI) Implements IPageIncludeHandler.JavaScriptContextCreated
    End Sub
    Public Overridable Sub OnLoadEnd(webui As WebUI, queryStringParams As Specialized.NameValueCollection) Implements IPageIncludeHandler.OnLoadEnd
    End Sub
    Public Overridable Sub CloseDown(webui As WebUI) Implements IPageIncludeHandler.CloseDown
    End Sub
End Class

''' <summary>A page left for another: where it was, how far it was scrolled, and its handler.</summary>
Public Class HistoryElement
    Public url As String
    Public scrollPos As Integer
    Public instanceID As String
    Public PageHandler As BasePageHandler

    Public Sub New(url As String, scrollPos As Integer, instanceID As String, handler As BasePageHandler)
        Me.url = url
        Me.scrollPos = scrollPos
        Me.instanceID = instanceID
        Me.PageHandler = handler
    End Sub
End Class
