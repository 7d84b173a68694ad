Imports System.IO
Imports System.Text
Imports CefSharp.WinForms

''' <summary>The app's AJAX responder (EUIAppSettings.ajaxResponder in TestApp): answers the apis named sc….</summary>
Public Class ScAjax
    Implements IAJAXResponder
    Public Function handleAJAX(webUI As WebUI, api As String, method As String, uriPath As String, JSONParams As Object) As Object Implements IAJAXResponder.handleAJAX
        ' Answers any api starting with "sc" with an anonymous object whose member names become
        ' the JSON keys api, method and args. Any other api gets Nothing. The tests expect
        ' "sc/users" and "get" from /Sc/Users/Get, so the names arrive here already lower-cased.
        Return If(api.StartsWith("sc"), New With {api, method, .args = JSONParams}, Nothing)
    End Function
End Class

''' <summary>The page sc_calls.html: answers dyn:// names, its own AJAX api and page calls.</summary>
Public Class Sc_calls
    Inherits RecordingPage
    Implements IAJAXResponder

    ''' <summary>
    ''' Content may be a string, a Stream or a StringBuilder; the tests expect each served as text
    ''' or bytes. The query value n arrives as a Double, so "?n=2" yields "n=2 Double". Returning
    ''' False for other names lets the master answer them.
    ''' </summary>
    Public Overrides Function OnDYNURLRequest(resourceName As String, queryStringParams As Dictionary(Of String, Object), ByRef content As Object) As Boolean
        Select Case resourceName
            Case "sc_text.txt" : content = $"n={queryStringParams("n")} {queryStringParams("n").GetType().Name}"
            Case "sc_bytes.png" : content = New MemoryStream({1, 2, 3})
            Case "sc_builder.css" : content = New StringBuilder(".sc{}")
            Case Else : Return False
        End Select
        Return True
    End Function

    Public Function handleAJAX(webUI As WebUI, api As String, method As String, uriPath As String, JSONParams As Object) As Object Implements IAJAXResponder.handleAJAX
        ' The page's own responder covers only the "scpage" api. Its string answer is sent as a
        ' JSON string, "\"page get\"".
        Return If(api = "scpage", "page " & method, Nothing)
    End Function

    Public Function ScSum(webUI As WebUI, json As Object) As Integer
        ' The argument is accepted either as a JSON string or as a parsed JObject. For example,
        ' a=2 and b=3 return 5.
        Dim o = If(TypeOf json Is String, Newtonsoft.Json.Linq.JObject.Parse(CStr(json)), CType(json, Newtonsoft.Json.Linq.JObject))
        Return o.Value(Of Integer)("a") + o.Value(Of Integer)("b")
    End Function

    Public Function ScWho(webUI As WebUI, json As Object) As String
        ' ScMaster has the same method returning "master", so the tests can tell which handler a
        ' proxy call reached.
        Return "page"
    End Function
End Class

''' <summary>The master handler set for the tests that ask the master after the page.</summary>
Public Class ScMaster
    Inherits BasePageHandler

    Public Overrides Function OnDYNURLRequest(resourceName As String, queryStringParams As Dictionary(Of String, Object), ByRef content As Object) As Boolean
        ' The master is asked after the page, and answers only sc_master.txt.
        If resourceName <> "sc_master.txt" Then Return False
        content = "from master"
        Return True
    End Function

    Public Function ScWho(webUI As WebUI, json As Object) As String
        Return "master"
    End Function
End Class

''' <summary>The include sc_inc.html of sc_calls.html.</summary>
Public Class Sc_inc
    Inherits BaseIncludeHandler

    Public Function ScEcho(webUI As WebUI, json As Object) As Object
        ' Returns its argument unchanged, so the reply shows exactly what the include call
        ' received.
        Return json
    End Function
End Class

''' <summary>A request and its callback as the browser hands them to a scheme handler.</summary>
Public Class ScRequest
    Implements CefSharp.IRequest, CefSharp.ICallback
    ''' <summary>
    ''' Serves as both the request and the callback passed to ProcessRequestAsync. Continue, Cancel
    ''' and Dispose do nothing, and PostData is never set, so it stays Nothing.
    ''' </summary>
    Public Sub New(url As String)
        Me.Url = url
    End Sub
    Public ReadOnly Property Url As String Implements CefSharp.IRequest.Url
    Public ReadOnly Property PostData As CefSharp.IPostData Implements CefSharp.IRequest.PostData
    Public Sub [Continue]() Implements CefSharp.ICallback.Continue
    End Sub
    Public Sub Cancel() Implements CefSharp.ICallback.Cancel
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

<Collection("app")>
Public Class ScSchemeTests

    Private Shared Function Fetch(url As String, Optional body As String = Nothing) As FetchResponse
        ' Missing resources come back as Nothing, and the tests check that with Assert.Null.
        Return TestApp.Browser().Fetch(url, body)
    End Function

    ''' <summary>Runs code with ScMaster as the master page handler.</summary>
    Private Shared Sub WithMaster(code As Action)
        ' The previous master is restored in Finally, so the shared WebUI gets it back even when
        ' the code throws.
        Dim old = TestApp.WebUI.masterPageHandler
        TestApp.WebUI.masterPageHandler = New ScMaster
        Try
            code()
        Finally
            TestApp.WebUI.masterPageHandler = old
        End Try
    End Sub

    <Fact>
    Public Sub SchemeAppServesAppFilesAndTheAppDataFolders()
        Dim ui = TestApp.WebUI
        ' Writes files to the temp folder, the root app-data folder and a disk folder under the
        ' app dir before fetching them through their schemes.
        File.WriteAllText(Path.Combine(ui.AppData_temp_dir, "sc_t.txt"), "temp file")
        File.WriteAllText(Path.Combine(ui.AppData_temp_dir, "sc_t.html"), "<p>Sc tmp page</p><script src='app://a.js?x=|~CACHE_BUST~|'></script>")
        File.WriteAllText(Path.Combine(ui.AppData_root_dir, "sc_r.txt"), "root file")
        File.WriteAllText(Path.Combine(ui.AppData_root_dir, "sc_r.html"), "<p>Sc root page</p>")
        Directory.CreateDirectory(Path.Combine(ui.AppDir, "disk"))
        File.WriteAllText(Path.Combine(ui.AppDir, "disk", "sc_d.txt"), "disk file")

        Dim css = Fetch("app://css/sc_style.css")
        Assert.Equal(("text/css", ".sc { color: red; }"), (css.MimeType, css.Text.Trim()))
        Assert.Equal("application/json", Fetch("http://app/sc_data.json").MimeType)
        Assert.Equal("application/javascript", Fetch("app://sc_view.jsx").MimeType)
        Dim page = Fetch("app://html/sc_page.html").Text
        Assert.Contains("Sc include", page)
        Assert.Contains("src=""app://sc_view.jsx""", page)
        Assert.Equal("temp file", Fetch("tmp://sc_t.txt").Text)
        Assert.Equal("temp file", Fetch("http://tmp/sc_t.txt").Text)
        Assert.DoesNotContain("CACHE_BUST", Fetch("tmp://sc_t.html").Text)
        Assert.Equal("root file", Fetch("applicationdata://sc_r.txt").Text)
        Assert.Contains("Sc root page", Fetch("applicationdata://sc_r.html").Text)
        Assert.Equal("disk file", Fetch("disk://sc_d.txt").Text)
        Assert.Equal("root file", Fetch("fs://" & Path.Combine(ui.AppData_root_dir, "sc_r.txt").TrimStart("/"c)).Text)
        Assert.Null(Fetch("app://sc_nosuch.png"))
        Assert.Null(Fetch("tmp://sc_nosuch.png"))
    End Sub

    <Fact>
    Public Sub SchemeExeServesTheEntryAssemblysFiles()
        Dim json = Fetch("exe://data/sc_data.json")
        Assert.Equal(("application/json", "{""sc"": [1, 2]}"), (json.MimeType, json.Text.Trim()))
        Assert.Equal("text/css", Fetch("exe://sc_style.css").MimeType)
        Assert.Null(Fetch("exe://sc_nosuch.png"))
    End Sub

    <Fact>
    Public Sub SchemeDllServesLibraryFilesWithTheirRuntimeFillIns()
        Dim ui = TestApp.WebUI
        Assert.Contains($"--au-rez-width: {ui._targetFixedResolutionWidth}px;", Fetch("http://dll/au-css-vars.css").Text)
        Dim wait = Fetch("https://dll/wait.html").Text
        Assert.Contains($"width: {ui._targetFixedResolutionWidth}px !important;", wait)
        Assert.DoesNotContain("/*RUNTIME_OPACITY*/", wait)
        Assert.Contains("_e.useEmbeddedLibrariesAndCSS = false;", Fetch("http://dll/eui.js").Text)
        Assert.Equal($".sc {{ width: {ui._targetFixedResolutionWidth}px !important; height: {ui._targetFixedResolutionHeight}px; }}", Fetch("dll://sc_macros.css").Text.Trim())
        ' Checks the SQLite header of meta.db, then fetches it again to show the second answer's
        ' bytes match the first.
        Dim db = Fetch("aus://meta.db").Bytes
        Assert.Equal("SQLite format 3", Encoding.ASCII.GetString(db, 0, 15))
        Assert.Equal(db, Fetch("aus://meta.db").Bytes)
        ' Two requests for the cached file, both answered before either response is read.
        Dim first As New SchemeDLL(), second As New SchemeDLL()
        ' Only the first handler's return value is asserted. Each handler must then give a full,
        ' separate copy of the bytes through its own Stream.
        Assert.Equal(CefSharp.CefReturnValue.Continue, first.ProcessRequestAsync(New ScRequest("aus://meta.db"), New ScRequest("")))
        second.ProcessRequestAsync(New ScRequest("aus://meta.db"), New ScRequest(""))
        For Each handler In {first, second}
            Dim read As New MemoryStream()
            handler.Stream.CopyTo(read)
            Assert.Equal(db, read.ToArray())
        Next
        ' Fetched twice, so the repeat of a missing library file must also give Nothing.
        Assert.Null(Fetch("dll://sc_nosuch.png"))
        Assert.Null(Fetch("dll://sc_nosuch.png"))
    End Sub

    <Fact>
    Public Sub SchemeDynAsksThePageThenTheMaster()
        TestApp.Navigate("sc_calls.html", "Sc_calls")
        WithMaster(Sub()
                       ' The page answers its three names, the master answers sc_master.txt, and a
                       ' name neither knows gives Nothing.
                       Dim text = Fetch("dyn://sc_text.txt?n=2")
                       Assert.Equal(("text/plain", "n=2 Double"), (text.MimeType, text.Text))
                       Assert.Equal({1, 2, 3}, Fetch("dyn://sc_bytes.png").Bytes.Select(Function(b) CInt(b)))
                       Assert.Equal(".sc{}", Fetch("dyn://sc_builder.css").Text)
                       Assert.Equal("from master", Fetch("dyn://sc_master.txt").Text)
                       Assert.Null(Fetch("dyn://sc_nobody.txt"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub SchemeXhrAsksThePageThenTheAppsResponder()
        TestApp.Navigate("sc_calls.html", "Sc_calls")
        Assert.Equal("""page get""", Fetch("ajax://scpage/get", "{}").Text)
        ' Neither the page nor its own responder knows "sc/users", so TestApp's ScAjax answers.
        ' The ajax and xhr hosts both reach the responders.
        Dim reply = Fetch("http://ajax/Sc/Users/Get", "{""a"":2}")
        Assert.Equal(("application/json", "{""api"":""sc/users"",""method"":""get"",""args"":{""a"":2}}"), (reply.MimeType, reply.Text))
        Assert.Equal("{""api"":""sc"",""method"":""x"",""args"":{}}", Fetch("http://xhr/sc/x", "{}").Text)
        ' When no responder answers, the reply is a JSON object whose nodata is true.
        Assert.True(Newtonsoft.Json.Linq.JObject.Parse(Fetch("ajax://nobody/x", "{}").Text).Value(Of Boolean)("nodata"))
    End Sub

    <Fact>
    Public Sub SchemePageAndTheProxiesCallThePageMasterAndIncludes()
        TestApp.Navigate("sc_calls.html", "Sc_calls")
        ' The page scheme takes a body with the method name and its json as a string. An unknown
        ' method, or no body at all, answers "{}".
        Assert.Equal("5", Fetch("http://page/", "{""method"":""ScSum"",""json"":""{\""a\"":2,\""b\"":3}""}").Text)
        Assert.Equal("{}", Fetch("http://page/", "{""method"":""ScNone"",""json"":""""}").Text)
        Assert.Equal("{}", Fetch("http://page/").Text)

        Dim repository = TestApp.Browser().JavascriptObjectRepository
        ' Both objects are bound from the page first, so the proxy invokes below can run.
        Assert.True(repository.BindObjectFromPage("_pageInternal") AndAlso repository.BindObjectFromPage("include"))
        Dim proxy = TestApp.WebUI.Proxy
        WithMaster(Sub()
                       ' An unqualified name reaches the master first, while "this." reaches the
                       ' page. ScSum exists only on the page, and an unknown method gives Nothing.
                       Assert.Equal("""master""", proxy.invoke("ScWho", "{}"))
                       Assert.Equal("""page""", proxy.invoke("this.ScWho", "{}"))
                       Assert.Equal("3", proxy.invoke("ScSum", "{""a"":1,""b"":2}"))
                       Assert.Null(proxy.invoke("ScNone", ""))
                   End Sub)
        ' A class-qualified name reaches the include handler. ProxyInclude reaches it by its
        ' include key, and an unknown key answers "{}".
        Assert.Equal("[1,2]", proxy.invoke("Sc_inc.ScEcho", "[1,2]"))
        Assert.Equal("{""v"":1}", TestApp.WebUI.ProxyInclude.invoke("app://sc_inc.html", "ScEcho", "{""v"":1}"))
        Assert.Equal("{}", TestApp.WebUI.ProxyInclude.invoke("sc_nokey", "ScEcho", ""))
    End Sub

    <Fact>
    Public Sub AnyOtherSchemeGetsAnEmptyAnswer()
        ' The factory still returns a handler for a scheme it does not serve, but that handler has
        ' no Stream.
        Dim handler = TestApp.WebUI._factory.Create(Nothing, Nothing, "sc", Nothing)
        Assert.Null(handler.Stream)
    End Sub
End Class
