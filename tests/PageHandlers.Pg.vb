' Page handlers of the page-composition tests (PageTests): the app's classes named like their pages.

''' <summary>The app's master page handler (an app class named master serves every page); it records its calls on Pg pages only.</summary>
Public Class Master
    Inherits BasePageHandler
    Private Shared Sub Note(webui As WebUI, entry As String)
        If webui._url.Contains("/pg_") Then TestApp.Record("Master." & entry)
    End Sub
    Public Overrides Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        Note(webui, $"OnLoadStart {queryStringParams}")
    End Sub
    Public Overrides Sub CloseDown(webui As WebUI)
        Note(webui, "CloseDown")
    End Sub
    ''' <summary>
    ''' Answers only the au-pg-greeting tag and returns False for any other tag, so those are left
    ''' unanswered here. For who="you" the content becomes "Pg hello you", which PageTests finds on
    ''' pg_attrs.html.
    ''' </summary>
    Public Overrides Function OnDynamicTagRequest(tagName As String, attributes As Dictionary(Of String, Object), ByRef content As Object) As Boolean
        If tagName <> "au-pg-greeting" Then Return False
        content = $"Pg hello {attributes("who")}"
        Return True
    End Function
End Class

''' <summary>
''' Records under Me.GetType().Name, so each empty subclass below is recorded under its own class
''' name without code of its own. OnLoadStart records before handing on to RecordingPage.
''' </summary>
Public Class PgPage
    Inherits RecordingPage
    Public Overrides Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        TestApp.Record($"{Me.GetType().Name}.OnLoadStart {queryStringParams}")
        MyBase.OnLoadStart(webui, queryStringParams)
    End Sub
    Public Overrides Sub CloseDown(webui As WebUI)
        TestApp.Record($"{Me.GetType().Name}.CloseDown")
    End Sub
End Class

''' <summary>
''' These classes carry no code; each class name matches one pg_*.html page, and the tests expect
''' that name as the page's handler.
''' </summary>
Public Class Pg_Handler
    Inherits PgPage
End Class

Public Class Pg_Other
    Inherits PgPage
End Class

Public Class Pg_Bare
    Inherits PgPage
End Class

Public Class Pg_Explicit
    Inherits PgPage
End Class

Public Class Pg_Macros
    Inherits PgPage
End Class

Public Class Pg_Includes
    Inherits PgPage
End Class

Public Class Pg_Modals
    Inherits PgPage
End Class

Public Class Pg_Generic
    Inherits PgPage
End Class

''' <summary>Asks for no background of its own: Nothing.</summary>
Public Class Pg_NoBg
    Inherits PgPage
    Implements ICustomPageBackground
    Public Function getBackgroundURL() As String Implements ICustomPageBackground.getBackgroundURL
        Return Nothing
    End Function
End Class

Public Class Pg_Attrs
    Inherits PgPage
    ''' <summary>
    ''' Records the attribute keys in order and replaces the element's html with the attribute
    ''' count. On pg_attrs.html the test expects one call with "kind" and then one with "size,kind";
    ''' size="2" kind="veg" gives "&lt;b&gt;Pg precomposed 2&lt;/b&gt;".
    ''' </summary>
    Public Overrides Function OnPreComposeRequest(attributes As Dictionary(Of String, Object), ByRef html As String) As Boolean
        TestApp.Record("Pg_Attrs.precompose " & String.Join(",", attributes.Keys))
        html = $"<b>Pg precomposed {attributes.Count}</b>"
        Return True
    End Function
    Public Overrides Function OnDynamicTagRequest(tagName As String, attributes As Dictionary(Of String, Object), ByRef content As Object) As Boolean
        If tagName <> "eui-dynamic" Then Return False
        content = $"Pg dynamic {attributes("name")}"
        Return True
    End Function
End Class

Public Class Pg_Chrome
    Inherits PgPage
    Implements ICustomPageBackground
    ''' <summary>
    ''' The ByRef backgroundColor is how the title bar colour gets out. The test expects
    ''' "background: navy" in the titlebar rule and this markup inside div.eui-nc.
    ''' </summary>
    Public Overrides Function NonClientRender(webUI As WebUI, rect As Rectangle, ByRef backgroundColor As String) As String
        backgroundColor = "navy"
        Return "<b>Pg NC</b>"
    End Function
    Public Function getBackgroundURL() As String Implements ICustomPageBackground.getBackgroundURL
        Return "app://html/pg_sky.png"
    End Function
End Class

''' <summary>An include's handler: records its args and the query of its key.</summary>
Public Class Pg_Inc
    Inherits BaseIncludeHandler
    ''' <summary>
    ''' Joins args as key=value with commas, then appends the query. The test expects
    ''' "color=red,size=3 n=2" for pg1?n=2, and two spaces for the widget, which has neither args
    ''' nor query.
    ''' </summary>
    Public Overrides Sub OnLoadStart(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        TestApp.Record($"{Me.GetType().Name}.OnLoadStart {String.Join(",", args.Select(Function(a) $"{a.Key}={a.Value}"))} {queryStringParams}")
    End Sub
End Class

Public Class Pg_Widget
    Inherits Pg_Inc
End Class

Public Class Pg_Dlg
    Inherits PlainModal
    ''' <summary>
    ''' Checked after leaving pg_modals.html, when the host page closes down.
    ''' </summary>
    Public Overrides Sub OnHostPageCloseDown(webui As WebUI)
        TestApp.Record("Pg_Dlg.OnHostPageCloseDown")
    End Sub
End Class
