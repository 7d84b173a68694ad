''' <summary>
''' The app's own object, handed in as EUIAppSettings.myApp. The engine calls it at start-up, on
''' window and input events, and for what no page handles; an app overrides what it needs.
''' </summary>
Public Class EuiApp
    ''' <summary>The window has been shown for the first time.</summary>
    Public Overridable Sub platformInitialized(webui As WebUI)
    End Sub
    ''' <summary>True keeps the window open.</summary>
    Public Overridable Function QueryUnload() As Boolean
        Return False
    End Function
    Public Overridable Sub ContextMenuClick(webui As WebUI, id As String)
    End Sub
    ''' <summary>A key that the page did not take.</summary>
    Public Overridable Function HandleHotKey(webui As WebUI, windowsKeyCode As Integer) As Boolean
        Return False
    End Function
    Public Overridable Sub HandleCustomEvent(eventName As String, args As Object)
    End Sub
    Public Overridable Sub OnRightClick(x As Integer, y As Integer, webui As WebUI)
    End Sub
    Public Overridable Sub OnLeftClick(x As Integer, y As Integer, webui As WebUI)
    End Sub
    Public Overridable Sub OnActivate(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
    End Sub
    Public Overridable Sub OnDeActivate(webui As WebUI)
    End Sub
End Class
