Imports System.Data.SQLite
Imports System.IO
Imports CefSharp
Imports CefSharp.Web

Imports System.Net.Mime
Imports System.Runtime.CompilerServices
Imports JalsaRix.WebUI
Imports HtmlAgilityPack


''' <summary>
''' Each instance serves one CEF resource request. ProcessRequestAsync builds the page HTML through
''' processMarkupDirectives and the helpers below, then hands it to the ResourceHandler base as a
''' stream. Most of the state lives on the shared g_WebUI object. The instance fields carry flags
''' that one helper sets and a later step of the same request reads.
''' </summary>
Public Class SchemeCLR
    Inherits CefSharp.ResourceHandler
    ''' <summary>
    ''' Starts as the first dot-separated part of the resource name and is replaced when the query
    ''' has a non-empty handler parameter; it names the page handler class that gets created.
    ''' </summary>
    Private _typeName As String = ""
    ''' <summary>
    ''' Used to look up and create handler and modal classes by name. InjectStandardLibs builds an
    ''' extra instance with Nothing here, and only calls doHeadPostProcessing on it, which never
    ''' reads this field.
    ''' </summary>
    Private ReadOnly _factory As ElectricSchemeHandlerFactory = Nothing
    Private ReadOnly _webUI As WebUI = Nothing
    ''' <summary>
    ''' Set by handleMasterPageDirective and exposed through HasMasterPage; g_WebUI.hasMasterPage is
    ''' always set to the same value at the same time.
    ''' </summary>
    Private _hasMasterPage As Boolean = False
    Private _url As String = ""
    ''' <summary>
    ''' Handler for the page being served. It also becomes g_WebUI.ActiveHandler, so the composing
    ''' helpers reach the same object through either path.
    ''' </summary>
    Private _thisHandler As IPageHandler = Nothing
    ''' <summary>
    ''' Set by handleMasterPageDirective during composition, then read by ProcessRequestAsync to
    ''' decide whether to inject the title bar.
    ''' </summary>
    Private _skipInject As Boolean = False 'when true, no javascript libs (including jquery, or css libs, including semantic will be injected into the page.
    ''' <summary>
    ''' Query parameters of this request, kept so handleMasterPageDirective can pass them to the
    ''' master handler's OnLoadStart; stays empty when the URL has no query.
    ''' </summary>
    Private _queryString As New Specialized.NameValueCollection()
    ''' <summary>
    ''' Filled from the template's background-img attribute in getPageAttributes;
    ''' ProcessRequestAsync applies it as the last background layer.
    ''' </summary>
    Private _pageAttributeBackgroundImage As String = ""

    ''' <summary>
    ''' The base is created for text/html with no stream; the real stream, length, MIME type and
    ''' status code are set at the end of ProcessRequestAsync.
    ''' </summary>
    Sub New(factory As ElectricSchemeHandlerFactory, webUI As WebUI)
        MyBase.New("text/html", Nothing)
        _factory = factory
        _webUI = webUI
    End Sub


    ''' <summary>
    ''' Runs the whole page pipeline in order: normalise the URL, pick the handler, close down the
    ''' previous page's handlers, compose the markup, add title bar, backgrounds and modals, then
    ''' answer CEF synchronously through the callback.
    ''' </summary>
    Public Overrides Function ProcessRequestAsync(ByVal request As IRequest, ByVal callback As ICallback) As CefReturnValue


        Dim overallTick As Integer = Environment.TickCount

        Dim url As String = request.Url

        Dim pathEnd As Integer = (url & "?").IndexOf("?"c)
        If Not url.Substring(0, pathEnd).Contains(".") Then
            url = url.Insert(pathEnd, ".html")
        End If


        Dim param As String = ""
        ' param receives the query text after the resource name; it stays empty when there is
        ' none, and the query parsing below is skipped in that case.
        Dim resourceName As String = getResourceNameFromURL(url, param)
        Dim nvc As New Specialized.NameValueCollection()
        GetProperFileNameCaseInAssembly(resourceName, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly())
        ' The extension is the last dot-separated part and the type name is the first one. For a
        ' resource named home.html, ext is "html" and _typeName is "home".
        Dim ext As String = resourceName.Split(".")(UBound(resourceName.Split(".")))
        Me._typeName = resourceName.Split(".")(0)
        If param.Length > 0 Then
            'some querystring param on the request
            nvc = System.Web.HttpUtility.ParseQueryString(param)

            ' A separate parse is kept on the instance for the master handler; nvc goes to this
            ' page's handler and to g_WebUI.
            _queryString = System.Web.HttpUtility.ParseQueryString(param)

            ' A handler query parameter, with any single quotes stripped, overrides the type name
            ' taken from the path; an empty value leaves the path-derived name in place.
            Dim newHandler As String = getParamFromNameValueCollection(nvc, "handler", "")
            newHandler = newHandler.Replace("'", "")
            If newHandler.Length > 0 Then
                _typeName = newHandler
            End If
        End If

        '/////////////////////
        If Not g_WebUI.masterPageHandlerSearchCompleted Then
            ' The master handler is searched for only once per g_WebUI. The completed flag below
            ' is set even when no master class exists, so later requests never repeat the search.
            If g_WebUI.masterPageHandler Is Nothing Then
                If _factory.classExistsInAssembly("master") Then

                    ' The created object is stored only when it is an IPageHandler or a
                    ' BasePageHandler; any other type leaves masterPageHandler as Nothing.
                    Dim handlerClass As Object = _factory.createInstanceByName("master")
                    If TypeOf handlerClass Is IPageHandler Then 'Try casting the Class as IPageHander.
                        g_WebUI.masterPageHandler = CType(handlerClass, IPageHandler)
                    ElseIf TypeOf handlerClass Is BasePageHandler Then
                        g_WebUI.masterPageHandler = handlerClass
                    End If
                Else
                    g_WebUI.masterPageHandler = Nothing
                End If

            End If
            ' Set after the search whatever its outcome, which makes the lookup a one-time step.
            g_WebUI.masterPageHandlerSearchCompleted = True
        End If

        '//////////////////

        Debug.Print($"Required Page Handler is {_typeName}")

        ' A missing class does not fail the request: the default handler serves the page and a
        ' warning is queued for the console.
        If _factory.classExistsInAssembly(_typeName) Then
            _thisHandler = _factory.createInstanceByName(_typeName)

        Else

            _thisHandler = New DefaultPageHandler()
            g_WebUI.addPendingConsoleMsg($"No page handler found for {_typeName}.  Falling back to default implementation.", ConsoleMsg.eui_Warning)



        End If

        'If Class has closedown, then we know its a BASEPAGEHANDLER and handles the master page for us.

        If g_WebUI.ActiveHandler IsNot Nothing Then

            ' The master handler is closed first, then the outgoing page's handler; both get
            ' CloseDown before ActiveHandler is replaced below.
            If g_WebUI.hasMasterPage AndAlso g_WebUI.masterPageHandler IsNot Nothing Then  'close the master page handler down first.

                g_WebUI.masterPageHandler.CloseDown(g_WebUI)

            End If

            g_WebUI.ActiveHandler.CloseDown(g_WebUI)

        End If


        'set the "active" handler to the page we just switched to.
        If g_WebUI.ActiveHandler Is Nothing Then
            ' From here on, ActiveHandler is the new page's handler. DoPreCompose and
            ' doDynamicTagReplacements call it during composition further down.
            g_WebUI.ActiveHandler = _thisHandler
        Else
            g_WebUI.ActiveHandler = _thisHandler
        End If


        ' The final URL, including any ".html" added above, is recorded both here and on g_WebUI.
        Me._url = url
        g_WebUI._url = Me._url

        If Not _thisHandler Is Nothing Then

            ' The page handler's OnLoadStart runs before g_WebUI's own OnLoadStart, and both run
            ' before any markup is composed.
            g_WebUI.ActiveHandler.OnLoadStart(g_WebUI, nvc)

        End If

        g_WebUI.OnLoadStart(nvc)


        'Handle modals.

        Using cb = callback

            Dim newHTML As String = ""
            Dim responseStream As Stream = Nothing
            ' Besides returning the composed markup, this call sets _skipInject,
            ' _pageAttributeBackgroundImage and g_WebUI._noUIFramework. The checks that follow
            ' depend on those values, so this call must come first.
            newHTML = processMarkupDirectives(url)
            ' The title bar is injected only when all of these hold: injection is not suppressed,
            ' the window uses custom chrome, and the page contains a jalsarix-titlebar element.
            If Not Me._skipInject Then
                If g_WebUI._customWindowChrome Then
                    Dim htmlDoc As New HtmlDocument()
                    htmlDoc.LoadHtml(newHTML)
                    Dim titlebarNode As HtmlNode = htmlDoc.DocumentNode.SelectSingleNode($"//jalsarix-titlebar")
                    If Not titlebarNode Is Nothing Then
                        'inject titlebar here. 
                        Dim ncRect As New Rectangle(63, 0, g_WebUI._targetFixedResolutionWidth * 0.89, 40)
                        ' The Fomantic UI title bar template is used only when a Fomantic version
                        ' is configured and the page did not opt out of the framework; otherwise
                        ' the generic template below is used.
                        If g_WebUI._fomanticUIVersion <> FomanticUIVersions.fui_NO_FomanticUI AndAlso Not g_WebUI._noUIFramework Then
                            Dim titlebar_html As String = readLocalTextResource("title_bar.html")
                            ' The template's "-32766px;" token is replaced with the target width
                            ' in pixels.
                            titlebar_html = titlebar_html.Replace("-32766px;", $"{g_WebUI._targetFixedResolutionWidth}px;")

                            Dim backgroundColor As String = "black"
                            ' The active handler renders the non-client content first. A handler
                            ' that is not a BasePageHandler yields Nothing, which becomes "".
                            ' backgroundColor starts as black and is passed along with the
                            ' rectangle.
                            Dim ncContent As String = If(TryCast(g_WebUI.ActiveHandler, BasePageHandler)?.NonClientRender(g_WebUI, ncRect, backgroundColor), "")
                            If ncContent.Length = 0 AndAlso g_WebUI.masterPageHandler IsNot Nothing Then

                                ' The master handler is asked only when the page handler produced
                                ' nothing. This cast requires the master handler to be a
                                ' BasePageHandler.
                                ncContent = CType(g_WebUI.masterPageHandler, BasePageHandler).NonClientRender(g_WebUI, ncRect, backgroundColor)

                            End If

                            ' With content, the title bar area is shown, the content replaces the
                            ' |~~NC~~| token and the chrome colour comes from backgroundColor.
                            ' Without content, the area is hidden and the chrome colour is black.
                            If ncContent.Length > 0 Then

                                titlebar_html = titlebar_html.Replace("var(--RUNTIME);", "block;")
                                titlebar_html = titlebar_html.Replace("|~~NC~~|", ncContent)
                                titlebar_html = titlebar_html.Replace("var(--RUNTIME_CHROME)", backgroundColor)

                            Else
                                titlebar_html = titlebar_html.Replace("var(--RUNTIME);", "none;")
                                titlebar_html = titlebar_html.Replace("var(--RUNTIME_CHROME)", "black")
                            End If

                            ' The whole jalsarix-titlebar element's inner markup is replaced by
                            ' the prepared template.
                            titlebarNode.InnerHtml = titlebar_html

                        Else
                            'inject a generic non-client area here, instead.
                            Dim generic_titlebar_html As String = readLocalTextResource("generic_title_bar.html")
                            ' The generic template gets the same width token replacement as the
                            ' Fomantic template before its layout tokens are filled.
                            generic_titlebar_html = generic_titlebar_html.Replace("-32766px;", $"{g_WebUI._targetFixedResolutionWidth}px;")


                            Dim backgroundColor As String = "black"
                            Dim ncContent As String = If(TryCast(g_WebUI.ActiveHandler, BasePageHandler)?.NonClientRender(g_WebUI, ncRect, backgroundColor), "")
                            If ncContent.Length = 0 AndAlso g_WebUI.masterPageHandler IsNot Nothing Then

                                ncContent = CType(g_WebUI.masterPageHandler, BasePageHandler).NonClientRender(g_WebUI, ncRect, backgroundColor)

                            End If

                            If ncContent.Length > 0 Then

                                ' The layout tokens are filled by doGenericBarReplacements before
                                ' the visibility, content and colour tokens are replaced on the
                                ' result.
                                titlebarNode.InnerHtml = doGenericBarReplacements(generic_titlebar_html)

                                titlebarNode.InnerHtml = titlebarNode.InnerHtml.Replace("var(--RUNTIME);", "block")
                                titlebarNode.InnerHtml = titlebarNode.InnerHtml.Replace("|~~NC~~|", ncContent)
                                titlebarNode.InnerHtml = titlebarNode.InnerHtml.Replace("var(--RUNTIME_CHROME)", backgroundColor)

                            Else


                                titlebarNode.InnerHtml = doGenericBarReplacements(generic_titlebar_html)
                                titlebarNode.InnerHtml = titlebarNode.InnerHtml.Replace("var(--RUNTIME);", "none")
                                titlebarNode.InnerHtml = titlebarNode.InnerHtml.Replace("var(--RUNTIME_CHROME)", "black")
                            End If

                        End If

                        ' The document is serialised back only when a title bar node was found;
                        ' otherwise newHTML stays as composed.
                        newHTML = htmlDoc.DocumentNode.OuterHtml

                    End If
                End If
            End If

            'look for ebc-background 
            Dim bg_htmlDoc As New HtmlDocument()
            bg_htmlDoc.LoadHtml(newHTML)
            Dim bgNode As HtmlNode = bg_htmlDoc.DocumentNode.SelectSingleNode("//electric-background")
            If bgNode Is Nothing Then

                bgNode = bg_htmlDoc.DocumentNode.SelectSingleNode("//jalsarix-background")

            End If
            If Not bgNode Is Nothing Then

                If bgNode.InnerHtml.Length > 0 Then

                    Dim bg_url As String = $"url('exe://{bgNode.InnerHtml}')"

                    If Not _thisHandler Is Nothing AndAlso TypeOf _thisHandler Is ICustomPageBackground Then

                        bg_url = $"url('{CType(_thisHandler, ICustomPageBackground).getBackgroundURL()}')"

                    End If

                    ' Each background layer appends a background-image declaration to the body's
                    ' inline style. An existing style of "color:red" becomes
                    ' "color:red;background-image:url(...)". An empty style just gets a leading
                    ' semicolon.
                    Dim bodyNode As HtmlNode = bg_htmlDoc.DocumentNode.SelectSingleNode("//body")

                    Dim styleNode As String = bodyNode.GetAttributeValue("style", "")

                    styleNode = $"{styleNode};background-image:{bg_url}"

                    bodyNode.SetAttributeValue("style", styleNode)

                    ' The background tag is removed so it does not render as page content.
                    bgNode.Remove()

                    newHTML = bg_htmlDoc.DocumentNode.OuterHtml
                End If

            End If


            If Me._thisHandler IsNot Nothing Then

                ' Second layer: the handler supplies a background either through
                ' ICustomPageBackground or through a non-empty GetBackgroundURL on
                ' BasePageHandler.
                If TypeOf Me._thisHandler Is ICustomPageBackground OrElse (TypeOf Me._thisHandler Is BasePageHandler AndAlso CType(Me._thisHandler, BasePageHandler).GetBackgroundURL.Length > 0) Then

                    'mod page scoped third
                    Dim handlerBgDoc As New HtmlDocument()
                    handlerBgDoc.LoadHtml(newHTML)
                    Dim bg_url As String = ""

                    If TypeOf Me._thisHandler Is ICustomPageBackground Then

                        ' A Nothing result from getBackgroundURL is turned into "", so the
                        ' fallback to GetBackgroundURL below runs.
                        bg_url = If(CType(Me._thisHandler, ICustomPageBackground).getBackgroundURL(), "")

                    End If


                    If bg_url.Length = 0 Then
                        bg_url = CType(Me._thisHandler, BasePageHandler).GetBackgroundURL()
                    End If

                    ' When the handler gives no URL but the template set a background-img
                    ' attribute, this layer changes nothing and the attribute layer below applies
                    ' it.
                    If bg_url.Length = 0 AndAlso Me._pageAttributeBackgroundImage.Length > 0 Then
                        'do nothing
                    Else
                        If bg_url.Length > 0 Then
                            Dim bodyNode As HtmlNode = handlerBgDoc.DocumentNode.SelectSingleNode("//body")
                            Dim styleNode As String = bodyNode.GetAttributeValue("style", "")

                            styleNode = $"{styleNode};background-image:url('{bg_url}')"

                            bodyNode.SetAttributeValue("style", styleNode)
                        End If


                        ' The document is re-serialised even when no URL was appended, as long as
                        ' the do-nothing branch was not taken.
                        newHTML = handlerBgDoc.DocumentNode.OuterHtml
                    End If

                End If

            End If

            Dim pageAttributeBackgroundImage As String = Me._pageAttributeBackgroundImage

            ' Last layer, from the template's background-img attribute. Because it is appended
            ' after any earlier declarations in the same style attribute, it is the one the
            ' browser applies.
            If pageAttributeBackgroundImage.Length > 0 Then
                'last -- mod page attribute (lowest)
                Dim attributeBgDoc As New HtmlDocument()
                attributeBgDoc.LoadHtml(newHTML)

                Dim bodyNode As HtmlNode = attributeBgDoc.DocumentNode.SelectSingleNode($"//body")
                Dim styleNode As String = bodyNode.GetAttributeValue("style", "")

                styleNode = $"{styleNode};background-image:url('{pageAttributeBackgroundImage}')"

                bodyNode.SetAttributeValue("style", styleNode)

                newHTML = attributeBgDoc.DocumentNode.OuterHtml

            End If

            ' Modal registration uses the final markup, so modals brought in by includes and the
            ' master page are registered too.
            handlePageModals(newHTML)

            ' The global PageState is set to False on every page that reaches this point.
            g_API.setGlobalState("PageState", False)

            ' The string is converted to a stream. The position is reset to 0 so CEF reads from
            ' the start, and the length, MIME type from the extension, and status 200 are set
            ' before Continue.
            responseStream = Utils.convertStringToStream(newHTML)


            If Not responseStream Is Nothing Then

                Me.Stream = responseStream
                Me.Stream.Position = 0
                Me.ResponseLength = Me.Stream.Length
                Me.MimeType = CefSharp.Cef.GetMimeType(ext)
                Me.StatusCode = 200
                Me.Stream = responseStream
                callback.Continue()
                Return CefReturnValue.ContinueAsync

            Else
                ' With no stream, the request is cancelled and Continue is returned instead of
                ' ContinueAsync.
                callback.Cancel()
                Return CefReturnValue.Continue

            End If


        End Using


    End Function


    ''' <summary>
    ''' Fills the generic title bar's placeholder tokens with pixel values derived from the target
    ''' width. Each token starts with "-" followed by a distinct digit run, so no token contains
    ''' another and the replacement order does not matter.
    ''' </summary>
    Private Function doGenericBarReplacements(s As String) As String

        ' At a width of 1920, "-0px", "-100px" and "-200px" become 1890, 1840 and 1790 px, each
        ' with !important.
        s = s.Replace("-0px", $"{g_WebUI._targetFixedResolutionWidth - 30}px !important;")
        s = s.Replace("-100px", $"{g_WebUI._targetFixedResolutionWidth - 80}px !important;")
        s = s.Replace("-200px", $"{g_WebUI._targetFixedResolutionWidth - 130}px !important;")

        'handle menu height with/without burger menu
        Dim y_displacement_height As Integer = 40
        ' The vertical offset is 40 px, or 80 px when the hamburger menu is allowed.
        If g_WebUI._allowHamburgerMenu Then y_displacement_height += 40

        'mimimum title width

        Dim logo_width As Double = (g_WebUI._targetFixedResolutionWidth * 0.25)
        ' At a width of 1920 without the hamburger menu: logo_width 480, max_title_y_pos
        ' 1920-(480+170)=1270, max_title_width 480, y_pos 40+480+68=588, max_title_width_1
        ' 1270-(40+480)=750.
        Dim max_title_y_pos As Double = (g_WebUI._targetFixedResolutionWidth - ((g_WebUI._targetFixedResolutionWidth * 0.25) + 170))
        Dim max_title_width As Double = g_WebUI._targetFixedResolutionWidth * 0.25

        Dim y_pos As Double = y_displacement_height + logo_width + 68 'where it belongs, adding 68 pixels for the window abckground;
        Dim max_title_width_1 As Double = max_title_y_pos - (y_displacement_height + logo_width)

        ' Values are Doubles, so widths not divisible by four produce fractions. For example,
        ' 1366*0.25 gives 341.5px.
        s = s.Replace("-1000px", $"{y_pos}px !important;")
        s = s.Replace("-1100px", $"{max_title_width_1}px !important;")
        s = s.Replace("-2000px", $"{max_title_y_pos}px !important;")
        s = s.Replace("-2100px", $"{max_title_width}px !important;")


        s = s.Replace("-9000px", $"{g_WebUI._targetFixedResolutionWidth}px !important;")
        ' The non-client height token takes g_WebUI.HEADER_HEIGHT in pixels.
        s = s.Replace("var(--nc-height)", $"{g_WebUI.HEADER_HEIGHT}px !important;")

        If g_WebUI._allowHamburgerMenu Then
            ' With the hamburger menu, three tokens are set to 80, 10 and 45 px. Without it, only
            ' two are set, to 65 and 15 px, and "-3000px" is left in the markup.
            s = s.Replace("-5000px", $"{80}px !important;")
            s = s.Replace("-3000px", $"{10}px !important;")
            s = s.Replace("-4000px", $"{45}px !important;")

        Else
            s = s.Replace("-5000px", $"{65}px !important;")
            s = s.Replace("-4000px", $"{15}px !important;")
        End If


            Return s
    End Function

    ''' <summary>
    ''' Shuts down the previous page's modals, empties the shared modal dictionary, then registers
    ''' one entry for each distinct IPageModal name found on eui-modal elements in the final page.
    ''' </summary>
    Private Sub handlePageModals(html_in As String)


        If Not Me._thisHandler Is Nothing Then
            If Me._webUI._dicPageModals IsNot Nothing AndAlso Me._webUI._dicPageModals.Count > 0 Then


                'This path handles the page state when navigating AWAY.
                'If navigating to a page WITHOUT a modal, the DICTMODALS AND ACTIVEPAGEMODAL should BE in a ready state for the next page
                'if navigating to a page WITH a modal, the handler is reloaded with the new modal page
                For Each pageModal As KeyValuePair(Of String, PageModalData) In Me._webUI._dicPageModals
                    ' Entries can hold Nothing, as the unknown-class branch below shows, so only
                    ' real instances get OnHostPageCloseDown.
                    If Not pageModal.Value.IPageModal Is Nothing Then
                        pageModal.Value.IPageModal.OnHostPageCloseDown(Me._webUI)
                    End If
                Next

            End If

            ' Clearing here, together with resetting the active modal, leaves the dictionary
            ' holding only the new page's modals.
            Me._webUI._dicPageModals.Clear()
            Me._webUI._activePageModal = Nothing

            '1. Comb through the page content and extract any ui-modals.

            Dim html As New HtmlDocument()
            html.LoadHtml(html_in)

            ' By this point, makeAllModalRefsLowercase has lowered every IPageModal value, so
            ' dictionary keys and type names are lowercase.
            Dim webComponentCollection As HtmlNodeCollection = html.DocumentNode.SelectNodes("//eui-modal")

            If Not webComponentCollection Is Nothing Then
                For Each webComponentNode As HtmlNode In webComponentCollection

                    Dim moduleName As String = webComponentNode.GetAttributeValue("IPageModal", "")
                    Dim moduleTypeName As String = ""

                    ' The type name is the text after the last "/". For example, "modals/login"
                    ' gives "login", while the full string stays the dictionary key.
                    If moduleName.Contains("/") Then
                        Dim chunks() As String = moduleName.Split("/")
                        moduleTypeName = chunks(UBound(chunks))
                    Else
                        moduleTypeName = moduleName
                    End If


                    ' A bare esc attribute, as in <eui-modal esc>, means True.
                    Dim esc As String = webComponentNode.GetAttributeValue("esc", "false")
                    ' A missing attribute defaults to "false". An empty value means True, and any
                    ' other value goes through CBool, so "true" and "false" are honoured.
                    Dim allowEsc As Boolean = esc.Length = 0 OrElse CBool(esc)

                    ' Keys are the full IPageModal strings, so a repeated name keeps its first
                    ' entry and only triggers the debugger warning below.
                    If Not Me._webUI._dicPageModals.ContainsKey(moduleName) Then

                        If Me._factory.classExistsInAssembly(moduleTypeName) Then

                            Dim typeHandler As Object
                            Try
                                ' A created object that is not an IPageModal makes the cast throw.
                                ' The exception is caught, no entry is added, and a message
                                ' appears only when a debugger is attached.
                                typeHandler = Me._factory.createModalInstanceByName(moduleTypeName)

                                Dim modalData As New PageModalData
                                modalData.IPageModal = CType(typeHandler, IPageModal)
                                modalData.TypeName = moduleTypeName
                                modalData.FullName = moduleName
                                modalData.AllowUserCancelWithESC = allowEsc

                                Me._webUI._dicPageModals.TryAdd(moduleName, modalData)


                            Catch ex As Exception

                                If debuggerAttached() Then
                                    Interaction.MsgBox($"{moduleTypeName} must Implement IPageModal Interface", MsgBoxStyle.Exclamation)
                                End If

                            End Try

                        Else

                            'when page modals are defined with the IPageModal INterface, add them to the PageModals collection to make them 
                            'Useable by other page handlers.

                            Dim module_type As IPageModal = Nothing

                            ' When no class of that name exists, the modal is still registered
                            ' with a Nothing IPageModal, so other handlers can find it by name.
                            Dim modalData As New PageModalData
                            modalData.IPageModal = module_type
                            modalData.TypeName = moduleTypeName
                            modalData.FullName = moduleName
                            modalData.AllowUserCancelWithESC = allowEsc
                            Me._webUI._dicPageModals.TryAdd(moduleName, modalData)
                        End If

                    Else

                        If debuggerAttached() Then
                            Interaction.MsgBox($"Warning, duplicate IPageModal tags detected.", MsgBoxStyle.Exclamation)

                            'deal with duplicate POSSiBLE custom element collision.
                        End If


                    End If


                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Resolves the page source, then runs the composition steps in a fixed order. Each step takes
    ''' and returns the whole HTML string, re-parsed as needed.
    ''' </summary>
    Private Function processMarkupDirectives(url As String) As String


        Dim ret As String = ""
        Dim is_local_code As Boolean = False

        'Maintain compatibility with 1.7. 

        If url.StartsWith("http://clr/") Then
            url = url.Replace("http://clr/", "clr://")
        End If

        If url.StartsWith("https://clr/") Then
            url = url.Replace("https://clr/", "clr://")
        End If

        If url.StartsWith("http://eui/") Then
            url = url.Replace("http://eui/", "clr://")
        End If

        If url.StartsWith("http://fs/") Then

            Dim filePath As String = url.Replace("http://fs/", "")

            If My.Computer.FileSystem.FileExists(filePath) Then

                ret = My.Computer.FileSystem.ReadAllText(filePath)
                is_local_code = True

            End If

        End If

        If url.StartsWith("http://tmp/") Then

            Dim filePath As String = url.Replace("http://tmp/", "")

            filePath = System.IO.Path.Combine(g_WebUI.AppData_temp_dir, filePath)

            If My.Computer.FileSystem.FileExists(filePath) Then

                ret = My.Computer.FileSystem.ReadAllText(filePath)
                is_local_code = True

            End If

        End If

        ' Only pages read from disk through fs or tmp get the standard libraries added to their
        ' own head here.
        If is_local_code Then InjectStandardLibs(ret)


        ' A URL already normalised in ProcessRequestAsync is unchanged; other callers without a
        ' dot get ".html" appended.
        If Not url.Contains(".") Then
            url = $"{url}.html"
        End If

        ' Embedded or app-directory resources are used only when no disk or temp file supplied
        ' content; ReadResourcesFromDisk chooses between the two.
        If ret.Length = 0 Then
            If _webUI.ReadResourcesFromDisk Then
                ret = readTextResourceFromDisk("clr", url, _webUI.AppDir, "")
            Else
                ret = readTextResource("clr", url, "")
            End If
        End If


        ' A missing page shows a message box, and composition continues with an empty string.
        If ret.Length = 0 Then
            Interaction.MsgBox($"Page {url} was not found.  Please make sure the URL is correct.", MsgBoxStyle.Exclamation, "Page Not Found")
        End If

        ' Pre-compose runs first, so au-precompose content supplied by the handler takes part in
        ' every later step.
        ret = DoPreCompose(ret)

        ' First modal pass: the page's own modals are collected with script tags added, then
        ' removed from the page and re-inserted at the top of the merged result, marked with
        ' eui-skip-modal.
        Dim modalMarkup As String = getAllModalMarkup(ret, url)
        'the page's modals are moved to the top of the page, so they leave their place here.
        If modalMarkup.Length > 0 Then ret = deleteModalNodesFromIncludes(ret)

        ' Returns the master markup, or "" when there is none. As a side effect it sets
        ' _skipInject and the hasMasterPage flags.
        Dim masterMarkup As String = handleMasterPageDirective(ret)

        If masterMarkup.Length > 0 Then
            ret = mergeThisPageIntoTheMaster(ret, masterMarkup)
        End If

        ' Modals are injected after the merge, so they end up at the top of the master's body, not
        ' inside the content zone.
        If modalMarkup.Length > 0 Then ret = injectModalInTopOfPage(ret, modalMarkup)

        ' data-include content is pulled in before include tags are handled, so the include tags
        ' it contains are expanded in the next step.
        ret = mergeDataAttributeIncludes(ret)

        ret = handleIncludeTags(ret)

        ' Second modal pass: only modals brought in by includes lack the eui-skip-modal mark, so
        ' only those are collected, removed and re-injected at the top.
        Dim mergedModalMarkup As String = getAllModalMarkup(ret, url)
        ret = deleteModalNodesFromIncludes(ret)

        If mergedModalMarkup.Length > 0 Then ret = injectModalInTopOfPage(ret, mergedModalMarkup)

        ' Modal names are lowercased after all modal sources are in place, so handlePageModals and
        ' later steps see one consistent spelling.
        ret = handleDefaultScriptTag(url, ret)

        ret = makeAllModalRefsLowercase(ret)
        ' Macros are replaced before dynamic tags, so handler-generated markup from
        ' doDynamicTagReplacements is not macro-expanded.
        ret = doMacroReplacements(ret)

        ret = doDynamicTagReplacements(ret)


        ' Cache busting is the final step and sees the fully composed page.
        ret = handleCacheBust(ret)


        Return ret

    End Function


    ''' <summary>
    ''' Appends the post-processed inject_head.html to the page's existing head content and writes
    ''' the result back through the ByRef argument. A page without a head element is left unchanged.
    ''' </summary>
    Private Sub InjectStandardLibs(ByRef thisPageHTML As String)
        Dim page_html As New HtmlDocument
        page_html.LoadHtml(thisPageHTML)
        Dim head_tg As HtmlNode = page_html.DocumentNode.SelectSingleNode("//head")

        If Not head_tg Is Nothing Then


            Dim existingLibraries As String = head_tg.InnerHtml
            Dim injectLibraries As String = readLocalTextResource("inject_head.html", False)

            ' doHeadPostProcessing reads only g_WebUI settings, so a separate instance with no
            ' factory is enough to run it.
            injectLibraries = New SchemeCLR(Nothing, g_WebUI).doHeadPostProcessing(injectLibraries)

            head_tg.InnerHtml = $"{existingLibraries} {injectLibraries}"

            thisPageHTML = page_html.DocumentNode.OuterHtml
            Return
        End If

    End Sub


    'Pre Compose directive callback. consider renaming
    Private Function DoPreCompose(thisPageHTML As String) As String

        ' Decides from the root template whether the page uses the UI framework, then lets the
        ' active handler fill au-precompose elements. The original string is returned untouched
        ' when nothing was replaced.
        Dim doc As HtmlDocument = New HtmlDocument()
        doc.LoadHtml(thisPageHTML)

        ' "/template" matches only a template at the root of the document, not a nested one.
        Dim templateNode As HtmlNode = doc.DocumentNode.SelectSingleNode($"/template")

        If Not templateNode Is Nothing Then
            If g_WebUI._fomanticUIVersion <> FomanticUIVersions.fui_NO_FomanticUI Then
                ' _noUIFramework becomes True only when a Fomantic version is configured and
                ' standard-ui-framework is false. Every other case sets it to False, which later
                ' decides the title bar template and the semantic library links.
                If Not CBool(templateNode.GetAttributeValue("standard-ui-framework", "true")) Then
                    g_WebUI._noUIFramework = True
                Else
                    If g_WebUI._fomanticUIVersion <> FomanticUIVersions.fui_NO_FomanticUI Then g_WebUI._noUIFramework = False
                End If
            Else
                g_WebUI._noUIFramework = False
            End If
        Else
            g_WebUI._noUIFramework = False
        End If

        ' ActiveHandler is already the new page's handler here, and only a BasePageHandler is
        ' offered pre-compose requests.
        If Not g_WebUI.ActiveHandler Is Nothing AndAlso TypeOf g_WebUI.ActiveHandler Is BasePageHandler Then

            ' This matches every element whose name starts with au-precompose. These elements also
            ' start with "au-", so doDynamicTagReplacements later offers them to
            ' OnDynamicTagRequest as well.
            Dim precompNodes = doc.DocumentNode.SelectNodes($"//*[starts-with(local-name(), 'au-precompose')]")
            Dim replacements As Boolean = False
            If Not precompNodes Is Nothing Then

                For Each node As HtmlNode In precompNodes

                    Dim attrs = node.GetAttributes()
                    Dim oDic As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

                    For Each attr As HtmlAttribute In attrs

                        ' When an attribute name repeats, the later value replaces the earlier one
                        ' in the dictionary.
                        If oDic.ContainsKey(attr.Name) Then oDic.Remove(attr.Name)
                        oDic.Add(attr.Name, attr.Value)

                    Next

                    Dim out As String = ""

                    ' Content is replaced only when the handler returns True and the out string is
                    ' non-empty.
                    If CType(g_WebUI.ActiveHandler, BasePageHandler).OnPreComposeRequest(oDic, out) Then

                        If out.Length > 0 Then

                            replacements = True
                            node.InnerHtml = out

                        End If

                    End If

                Next

                ' The document is serialised only after a replacement, so unchanged pages keep
                ' their exact original text.
                If replacements Then thisPageHTML = doc.DocumentNode.OuterHtml

            End If

        End If

        Return thisPageHTML

    End Function

    ''' <summary>
    ''' Lowercases each non-empty IPageModal attribute value. The document is always re-serialised,
    ''' even when there are no modals.
    ''' </summary>
    Private Function makeAllModalRefsLowercase(html As String) As String


        Dim html_doc As New HtmlDocument()
        html_doc.LoadHtml(html)
        Dim webComponentCollection As HtmlNodeCollection = html_doc.DocumentNode.SelectNodes("//eui-modal")

        If Not webComponentCollection Is Nothing Then

            For Each webComponentNode As HtmlNode In webComponentCollection
                Dim moduleTypeName As String = webComponentNode.GetAttributeValue("IPageModal", "")

                If moduleTypeName.Length > 0 Then
                    webComponentNode.SetAttributeValue("IPageModal", moduleTypeName.ToLower)
                End If
            Next

        End If

        Return html_doc.DocumentNode.OuterHtml

    End Function

    Private Function deleteModalNodesFromIncludes(html As String) As String

        Dim html_doc As New HtmlDocument()
        html_doc.LoadHtml(html)
        ' Removes every eui-modal not marked with eui-skip-modal="1". Modals that were already
        ' injected at the top stay, and fresh copies from includes go.
        Dim webComponentCollection As HtmlNodeCollection = html_doc.DocumentNode.SelectNodes("//eui-modal")

        ' Nodes are collected in one loop and removed in a second one, after the scan of the
        ' selected collection is finished.
        Dim deleteTheseNodes As New List(Of HtmlNode)

        If Not webComponentCollection Is Nothing Then

            For Each webComponentNode As HtmlNode In webComponentCollection
                If Not webComponentNode.GetAttributeValue("eui-skip-modal", "") = "1" Then
                    deleteTheseNodes.Add(webComponentNode)
                End If
            Next

        End If

        For Each webComponentNode As HtmlNode In deleteTheseNodes
            webComponentNode.Remove()  'remove this node (permanently
        Next

        Return html_doc.DocumentNode.OuterHtml

    End Function

    ''' <summary>
    ''' Prepends the collected modal markup to the body, or to the document itself when there is no
    ''' body, then marks every eui-modal in the result.
    ''' </summary>
    Private Function injectModalInTopOfPage(html As String, modalsMarkup As String) As String

        Dim html_doc As New HtmlDocument()
        html_doc.LoadHtml(html)
        Dim pageBody As HtmlNode = If(html_doc.DocumentNode.SelectSingleNode("//body"), html_doc.DocumentNode) ' a page without a body gets them at its top
        pageBody.InnerHtml = $"{modalsMarkup}{pageBody.InnerHtml}"

        'now we have to mark all the modals as being injected via PRE-PRocessing.
        Dim webComponentCollection As HtmlNodeCollection = html_doc.DocumentNode.SelectNodes("//eui-modal")
        ' The selection cannot be empty here: the caller only passes non-empty markup, and that
        ' markup is made of eui-modal elements.
        For Each webComponentNode As HtmlNode In webComponentCollection
            ' Every modal in the document gets the mark, including any already present, so later
            ' passes skip them all. The integer 1 is written as the attribute text "1" that the
            ' checks compare against.
            webComponentNode.SetAttributeValue("eui-skip-modal", 1) 'eui-skip-modal is checked in step3 to prevent injecting modal script tag twice.
        Next

        Return html_doc.DocumentNode.OuterHtml

    End Function

    ''' <summary>
    ''' Returns the concatenated outer HTML of every unmarked eui-modal, each with a script tag
    ''' appended. Only this method's own parsed copy is modified; the caller's string is unchanged.
    ''' </summary>
    Private Function getAllModalMarkup(html As String, host_page_url As String) As String
        Dim url As Uri

        If host_page_url.Length > 0 Then
            url = New Uri(host_page_url)
            Dim urlString As String = url.GetLeftPart(System.UriPartial.Path)
            Dim strFile() As String = urlString.Split("/")

            urlString.Replace(strFile(UBound(strFile)), "").Replace("clr://", "app://")
        End If


        Dim html_doc As New HtmlDocument()
        html_doc.LoadHtml(html)

        Dim modals As HtmlNodeCollection = html_doc.DocumentNode.SelectNodes("//eui-modal")

        Dim combinedModalHTML As String = ""

        If Not modals Is Nothing Then

            For Each modalNode As HtmlNode In modals

                If Not modalNode.GetAttributeValue("eui-skip-modal", "") = "1" Then

                    Dim js_url As String = modalNode.GetAttributeValue("src", "")

                    ' The script path is derived from src. For example, "modals/login.html" gives
                    ' <script src='modals/login.js'>. A src without .html is used as it is, and a
                    ' missing src gives src=''.
                    If js_url.EndsWith(".html") Then
                        js_url = js_url.Replace(".html", ".js")
                    End If
                    modalNode.InnerHtml += $"<script src='{js_url}'></script>"
                    combinedModalHTML += modalNode.OuterHtml
                End If
            Next
        End If
        Return combinedModalHTML
    End Function

    'this method replaces all eui-dyanmic tags with contextually dynamically generated markup.
    Private Function doDynamicTagReplacements(html As String) As String

        ' Offers each eui-dynamic element, then each element whose name starts with "au-", to the
        ' active handler and then to the master handler, and replaces its content with the
        ' returned markup.
        Dim html_doc As New HtmlDocument()
        html_doc.LoadHtml(html)

        Dim lstDynamicTags As New List(Of String)
        lstDynamicTags.Add("//eui-dynamic")
        lstDynamicTags.Add("//au-*")
        Dim handlesPrefixedTags As Boolean = False

        For Each dynamicTag As String In lstDynamicTags
            Dim prefix As String = ""
            Dim searchString As String = dynamicTag
            handlesPrefixedTags = False
            ' The "au-*" entry cannot be matched directly in XPath, so all elements are selected
            ' and filtered by name prefix below.
            If dynamicTag.Contains("*") Then
                searchString = "//*"
                prefix = "au-"
                handlesPrefixedTags = True
            End If
            ' The selection runs again on the current document for each pass, so au- elements
            ' produced by eui-dynamic replacements in the first pass are also offered in the
            ' second.
            Dim dynamicNodes As HtmlNodeCollection = html_doc.DocumentNode.SelectNodes(searchString)


            If Not dynamicNodes Is Nothing Then

                For Each dynamicNode As HtmlNode In dynamicNodes

                    If handlesPrefixedTags = False OrElse (handlesPrefixedTags AndAlso dynamicNode.Name.ToLower().StartsWith(prefix)) Then


                        Dim attributes As New Dictionary(Of String, Object)()

                        Dim attr As HtmlAttributeCollection = dynamicNode.Attributes
                        If Not attr Is Nothing Then

                            For Each attribute As HtmlAttribute In attr

                                ' Unlike DoPreCompose, the first value of a repeated attribute
                                ' name is kept, and attributes without a value are left out.
                                If Not attributes.ContainsKey(attribute.Name) AndAlso Not attribute.Value Is Nothing Then
                                    attributes.Add(attribute.Name, attribute.Value)
                                End If

                            Next

                        End If
                        Dim contentReplaced As Boolean = False
                        Dim newInnerHTML As String = ""

                        If Me._webUI.ActiveHandler IsNot Nothing Then

                            contentReplaced = Me._webUI.ActiveHandler.OnDynamicTagRequest(dynamicNode.Name, attributes, newInnerHTML)

                        End If


                        If Not contentReplaced Then
                            If Not Me._webUI.masterPageHandler Is Nothing Then

                                ' The master handler is asked only when the page handler is
                                ' missing or returns False.
                                contentReplaced = Me._webUI.masterPageHandler.OnDynamicTagRequest(dynamicNode.Name, attributes, newInnerHTML)

                            End If
                        End If


                        If contentReplaced Then

                            ' The element itself stays; only its inner markup changes, and only
                            ' when a handler reports a replacement.
                            dynamicNode.InnerHtml = newInnerHTML

                        End If

                    End If

                Next

            End If
        Next

        Return html_doc.DocumentNode.OuterHtml

    End Function


    ''' <summary>
    ''' Finds or builds the master page, adds the head and body injections, and returns its markup.
    ''' It returns "" and clears both hasMasterPage flags when no master applies.
    ''' </summary>
    Friend Function handleMasterPageDirective(html As String) As String

        Dim html_doc As New HtmlDocument()
        html_doc.LoadHtml(html)
        Dim masterPageTag As HtmlNode
        ' An explicit master tag can be written as master or as jalsarix-master.
        masterPageTag = html_doc.DocumentNode.SelectSingleNode("//master")

        If masterPageTag Is Nothing Then
            masterPageTag = html_doc.DocumentNode.SelectSingleNode($"//jalsarix-master")
        End If

        ' A jalsarix-no-inject element anywhere in the page sets _skipInject for the rest of the
        ' request, including the title bar step in ProcessRequestAsync.
        If Not html_doc.DocumentNode.SelectSingleNode("//jalsarix-no-inject") Is Nothing Then
            _skipInject = True
        Else
            _skipInject = False
        End If


        Dim dynamicMasterPage As String = ""
        'handle when no explicitly declared master at all.


        If masterPageTag Is Nothing AndAlso Not Me._skipInject Then
            ' An implicit master is searched for only when the page names none and injection is
            ' not suppressed. The app's master.html is tried first, then the built-in one if
            ' useDefaultMasterPage is set.
            Dim master_page As String = "master.html"
            'does the myapp assembly contain a master.html file?
            If textResourceExists(master_page) Then
                ' With a debugger attached and ReadResourcesFromDisk set, the app master is read
                ' from the app directory, so edits show without a rebuild.
                If debuggerAttached() AndAlso g_WebUI.ReadResourcesFromDisk Then
                    dynamicMasterPage = readTextResourceFromDisk("app", $"app://html/master/{master_page}", _webUI.AppDir, "")
                Else
                    dynamicMasterPage = readTextResource(master_page)
                End If

            Else
                If g_WebUI.useDefaultMasterPage Then
                    dynamicMasterPage = readLocalTextResource(master_page)
                End If

            End If

            If dynamicMasterPage.Length > 0 Then

                'add eui-master-page-element class to all outermost nodes 

                Dim masterDoc As New HtmlDocument()
                masterDoc.LoadHtml(dynamicMasterPage)

                ' Every element except html, body and the main-content zone gets the
                ' eui-master-page-element class. For example, class "header" becomes "header
                ' eui-master-page-element".
                Dim allNodes As HtmlNodeCollection = masterDoc.DocumentNode.SelectNodes("//*")

                For Each node As HtmlNode In allNodes

                    Dim classList As String = ""

                    classList = node.GetAttributeValue("class", "").ToLower

                    ' The class list is compared in lowercase, so zones marked Main-Content or
                    ' eui-main-content in any casing are also left unmarked.
                    If Not node.Name.ToLower = "html" AndAlso Not node.Name.ToLower = "body" AndAlso
                        Not classList.Contains("eui-main-content") AndAlso Not classList.Contains("main-content") Then

                        If node.GetAttributeValue("class", "").Length > 0 Then
                            Dim s As String = node.GetAttributeValue("class", "")
                            s = $"{s} eui-master-page-element"
                            node.SetAttributeValue("class", s)
                        Else
                            node.SetAttributeValue("class", "eui-master-page-element")
                        End If

                    End If

                Next

                dynamicMasterPage = masterDoc.DocumentNode.OuterHtml
            End If

        End If

        ' An explicit master tag is honoured only through its href. A tag without href, and no
        ' implicit master, falls through to the "" return below.
        If Not masterPageTag Is Nothing OrElse dynamicMasterPage.Length > 0 Then

            'href is the path to be used for html files that should have a master page
            Dim href As String = ""

            If dynamicMasterPage.Length = 0 Then
                href = masterPageTag.GetAttributeValue("href", "")
            End If

            If href.Length > 0 OrElse dynamicMasterPage.Length > 0 Then

                ' Both flags are set before the master is read. If it then turns out to be empty,
                ' execution falls through to the end, which clears them again.
                _hasMasterPage = True
                g_WebUI.hasMasterPage = True

                If dynamicMasterPage.Length = 0 Then
                    If _webUI.ReadResourcesFromDisk Then
                        dynamicMasterPage = readResourceFromDiskAsString("app", href, _webUI.AppDir)
                    Else
                        dynamicMasterPage = readTextResource("app", href, "")
                    End If

                End If

                If dynamicMasterPage.Length > 0 Then
                    'the master handler starts with each page that has the master; the query is the page's.
                    g_WebUI.masterPageHandler?.OnLoadStart(g_WebUI, _queryString)

                    ' Each page that gets a master also starts the master handler, passing this
                    ' page's query parameters, before the master markup is processed.
                    Dim masterDoc As New HtmlDocument()
                    masterDoc.LoadHtml(dynamicMasterPage)
                    Dim headNode As HtmlNode = masterDoc.DocumentNode.SelectSingleNode("//head")

                    ' A master without a head gets one prepended to its html element, or to the
                    ' document when there is no html element.
                    If headNode Is Nothing Then

                        Dim rootNode As HtmlNode = masterDoc.DocumentNode.SelectSingleNode("//html")
                        If rootNode Is Nothing Then rootNode = masterDoc.DocumentNode
                        rootNode.PrependChild(masterDoc.CreateElement("head"))

                        headNode = masterDoc.DocumentNode.SelectSingleNode("//head")

                    End If

                    If Not Me._skipInject Then
                        'facilities injecting head data here
                        'inject the GLOBAL eui javascript namespace and handlers here:
                        Dim injectHead As String = ""

                        Dim head_file As String = ""
                        ' _useEmbeddedLibrariesAndCSS chooses the full or the clean built-in head
                        ' template.
                        If g_WebUI._useEmbeddedLibrariesAndCSS Then
                            head_file = "inject_head.html"
                        Else
                            head_file = "inject_head_clean.html"
                        End If

                        injectHead = readLocalTextResource(head_file)
                        Dim js_node As String = ""
                        Dim css_node As String = ""
                        Dim jalsarixmasterjs As String = ""


                        ' An app-supplied inject_head.html is appended after the built-in head
                        ' template. With a debugger attached, it is searched for on disk in the
                        ' inject folder, the app directory and the html folder, in that order,
                        ' before falling back to the resource.
                        If resourceExists("inject_head.html") Then
                            'inject_head.html supliments and overrides anything in the master.html page!
                            'So lookup on master-> app, then overwrite with the inject_head.html file if it exists anywhere.
                            'ket the inject_head.html file supliment the defined master.
                            If debuggerAttached() Then
                                Dim ppath = IO.Path.Combine(_webUI.AppDir, "inject", "inject_head.html")

                                If Not My.Computer.FileSystem.FileExists(ppath) Then
                                    ppath = IO.Path.Combine(_webUI.AppDir, "inject_head.html")

                                    If Not My.Computer.FileSystem.FileExists(ppath) Then
                                        ppath = IO.Path.Combine(_webUI.AppDir, "html", "inject_head.html")
                                    End If

                                End If

                                If My.Computer.FileSystem.FileExists(ppath) Then
                                    injectHead = $"{injectHead}{My.Computer.FileSystem.ReadAllText(ppath)}"
                                Else
                                    injectHead = $"{injectHead}{readTextResource("inject_head.html")}"
                                End If


                            Else
                                injectHead = $"{injectHead}{readTextResource("inject_head.html")}"
                            End If
                        End If

                        ' The semantic library placeholders, head styles and toast position are
                        ' resolved once, on the combined head markup.
                        injectHead = doHeadPostProcessing(injectHead)

                        ' The injected libraries go before the master's own head content. The app
                        ' scripts and styles below are appended after it.
                        headNode.InnerHtml = $"{injectHead}{headNode?.InnerHtml}"

                        'handle modifying and enforcing other application level libs

                        If textResourceExists("app.js") Then
                            ' app.js and master.js are inlined into script elements. With a
                            ' debugger attached, they are read from the app directory. When the
                            ' app has no master.js, the built-in one is used if
                            ' useDefaultMasterPage is set.
                            If debuggerAttached() Then
                                js_node = String.Format("<script>{0}</script>", readTextResourceFromDisk("app", "app://html/app.js", _webUI.AppDir, ""))
                            Else
                                js_node = String.Format("<script>{0}</script>", readTextResource("app.js"))
                            End If
                            headNode.InnerHtml += js_node
                        End If

                        If textResourceExists("master.js") Then

                            If debuggerAttached() Then
                                jalsarixmasterjs =
                                    String.Format("<script>{0}</script>",
                                    readTextResourceFromDisk("app", "app://html/master/master.js", _webUI.AppDir, ""))
                            Else
                                jalsarixmasterjs = String.Format("<script>{0}</script>", readTextResource("master.js"))
                            End If


                            headNode.InnerHtml += jalsarixmasterjs

                        Else

                            If g_WebUI.useDefaultMasterPage Then

                                jalsarixmasterjs =
                                    String.Format("<script>{0}</script>",
                                    readLocalTextResource("master.js"))
                                headNode.InnerHtml += jalsarixmasterjs

                            End If

                        End If


                        ' theme.css is read from app\theme under the application directory
                        ' whenever that file exists on disk, independent of the embedded
                        ' resources.
                        Dim themecssPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "app\theme\theme.css")
                        If My.Computer.FileSystem.FileExists(themecssPath) Then
                            Dim themecss As String = $"<style>{My.Computer.FileSystem.ReadAllText(themecssPath)}</style>"
                            headNode.InnerHtml += themecss
                        End If


                        ' Styles are appended in this order: theme, semantic overrides, app.css,
                        ' default theme. For rules of equal specificity, the later stylesheet
                        ' wins. Each missing app file falls back to a built-in one only when
                        ' useDefaultMasterPage is set.
                        If textResourceExists("semantic_overrides.css") Then

                            If debuggerAttached() Then
                                css_node = String.Format("<style>{0}</style>", readTextResourceFromDisk("app", "app://html/css/semantic_overrides.css", _webUI.AppDir, ""))
                            Else
                                css_node = String.Format("<style>{0}</style>", readTextResource("semantic_overrides.css"))
                            End If

                            headNode.InnerHtml += css_node

                        Else
                            If g_WebUI.useDefaultMasterPage Then

                                css_node = $"<style>{readLocalTextResource("semantic_overrides.css")}</style>"
                                headNode.InnerHtml += css_node

                            End If
                        End If

                        If textResourceExists("app.css") = True Then
                            If debuggerAttached() Then
                                css_node = String.Format("<style>{0}</style>", readTextResourceFromDisk("app", "app://html/css/app.css", _webUI.AppDir, ""))
                            Else
                                css_node = String.Format("<style>{0}</style>", readTextResource("app.css"))
                            End If

                            headNode.InnerHtml += css_node

                        Else

                            If g_WebUI.useDefaultMasterPage Then
                                If g_WebUI._useEmbeddedLibrariesAndCSS Then
                                    css_node = $"<style>{readLocalTextResource("app.css")}</style>"
                                Else
                                    css_node = $"<style>{readLocalTextResource("app_clean.css")}</style>"
                                End If


                                headNode.InnerHtml += css_node

                            End If
                        End If

                        If textResourceExists("default_theme.css") Then
                            If debuggerAttached() Then
                                css_node = String.Format("<style>{0}</style>", readTextResourceFromDisk("app", "app://html/css/default_theme.css", _webUI.AppDir, ""))
                            Else
                                css_node = String.Format("<style>{0}</style>", readTextResource("default_theme.css"))
                            End If
                            headNode.InnerHtml += css_node

                        Else

                            If g_WebUI.useDefaultMasterPage Then

                                css_node = $"<style>{readLocalTextResource("default_theme.css")}</style>"

                                headNode.InnerHtml += css_node

                            End If
                        End If

                        ' inject_body, or its clean variant, goes before the master's existing
                        ' body content.
                        Dim bodyNode As HtmlNode = masterDoc.DocumentNode.SelectSingleNode("//body")

                        Dim inject_body As String = ""

                        If g_WebUI._useEmbeddedLibrariesAndCSS Then
                            inject_body = readLocalTextResource("inject_body.html")
                        Else
                            inject_body = readLocalTextResource("inject_body_clean.html")
                        End If

                        bodyNode.InnerHtml = $"{inject_body}{bodyNode.InnerHtml}"

                    Else
                        'Inject the following regardless
                        Dim inject_head As String = readLocalTextResource("inject_minimal.html")
                        ' Inject the singular library for master.html here
                        headNode.InnerHtml = $"{inject_head}{headNode.InnerHtml}"

                    End If

                    ' A non-empty return tells processMarkupDirectives to merge the page into this
                    ' master.
                    Return masterDoc.DocumentNode.OuterHtml

                End If  ' End Injectable head area
            End If 'end Master page not found.
        End If

        ' Every path without a usable master ends here, so both flags are False whenever "" is
        ' returned.
        Me._hasMasterPage = False
        g_WebUI.hasMasterPage = False
        Return ""

    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance. It replaces the size macros with values
    ''' from the target resolution.
    ''' </summary>
    Public Shared Function doMacroReplacements(ret As String) As String
        Dim handleEUIDimensions As String = $";width: {g_WebUI._targetFixedResolutionWidth}px !important; height: {g_WebUI._targetFixedResolutionHeight}px !important;"

        ret = ret.Replace("/*|~EUI-DIMENSIONS~|*/", handleEUIDimensions)
        ret = ret.Replace("|~EUI-DIMENSIONS~|", handleEUIDimensions)
        ret = ret.Replace("/*|~EUI-WIDTH-NUMERIC~|*/", $"{g_WebUI._targetFixedResolutionWidth}")
        ret = ret.Replace("|~EUI-WIDTH-NUMERIC~|", $"{g_WebUI._targetFixedResolutionWidth}")

        ret = ret.Replace("/*|~EUI-HEIGHT-NUMERIC~|*/", $"{g_WebUI._targetFixedResolutionHeight}")
        ret = ret.Replace("|~EUI-HEIGHT-NUMERIC~|", $"{g_WebUI._targetFixedResolutionHeight}")


        ret = ret.Replace("/*|~EUI-WIDTH-PX~|*/", $"{g_WebUI._targetFixedResolutionWidth}px !important;")
        ret = ret.Replace("|~EUI-WIDTH-PX~|", $"{g_WebUI._targetFixedResolutionWidth}px !important;")

        ret = ret.Replace("/*|~EUI-HEIGHT-PX~|*/", $"{g_WebUI._targetFixedResolutionHeight}px !important;")
        ret = ret.Replace("|~EUI-HEIGHT-PX~|", $"{g_WebUI._targetFixedResolutionHeight}px !important;")


        Return ret

    End Function

    ''' <summary>
    ''' Fills the placeholders of a head template: semantic library links according to the framework
    ''' setting, head styles according to auto-scaling, and the toast top position.
    ''' </summary>
    Friend Function doHeadPostProcessing(inject_head As String) As String

        'if UI framework is being used do the following:
        If Not g_WebUI._noUIFramework Then
            If g_WebUI._fomanticUIVersion = FomanticUIVersions.fui_Custom_theme Then
                inject_head = inject_head.Replace("||~SEMANITC~||", "exe")
            Else
                Select Case g_WebUI._fomanticUIVersion
                    Case FomanticUIVersions.fui_NO_FomanticUI
                        ' These replacements match the exact link and script tag text, with single
                        ' quotes. A template written any other way keeps its placeholder in these
                        ' branches.
                        inject_head = inject_head.Replace("<link rel='stylesheet' type='text/css' href='||~SEMANITC~||://semantic.min.css'>", "<link rel='stylesheet' type='text/css' href='http://dll/empty.css'>")
                        inject_head = inject_head.Replace("<script type='text/javascript' src='||~SEMANITC~||://semantic.min.js'></script>", "<script type='text/javascript' src='http://dll/empty.js'></script>")

                    Case FomanticUIVersions.fui_v284_Default_Theme
                        inject_head = inject_head.Replace("<link rel='stylesheet' type='text/css' href='||~SEMANITC~||://semantic.min.css'>", "<link rel='stylesheet' type='text/css' href='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.4/semantic.min.css'>")
                        inject_head = inject_head.Replace("<script type='text/javascript' src='||~SEMANITC~||://semantic.min.js'></script>", "<script type='text/javascript' src='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.4/semantic.min.js'></script>")

                    Case FomanticUIVersions.fui_v285_Default_Theme
                        inject_head = inject_head.Replace("<link rel='stylesheet' type='text/css' href='||~SEMANITC~||://semantic.min.css'>", "<link rel='stylesheet' type='text/css' href='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.5/semantic.min.css'>")
                        inject_head = inject_head.Replace("<script type='text/javascript' src='||~SEMANITC~||://semantic.min.js'></script>", "<script type='text/javascript' src='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.5/semantic.min.js'></script>")

                    Case FomanticUIVersions.fui_v286_Default_Theme
                        inject_head = inject_head.Replace("<link rel='stylesheet' type='text/css' href='||~SEMANITC~||://semantic.min.css'>", "<link rel='stylesheet' type='text/css' href='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.6/semantic.min.css'>")
                        inject_head = inject_head.Replace("<script type='text/javascript' src='||~SEMANITC~||://semantic.min.js'></script>", "<script type='text/javascript' src='https://cdnjs.cloudflare.com/ajax/libs/fomantic-ui/2.8.6/semantic.min.js'></script>")

                    Case Else 'Local UI Framework

                        inject_head = inject_head.Replace("||~SEMANITC~||://", "applicationdata://semantic/")

                End Select
            End If
        Else
            ' Pages that opted out of the UI framework get the empty stylesheet and script in
            ' place of the semantic ones, whatever version is configured.
            inject_head = inject_head.Replace("<link rel='stylesheet' type='text/css' href='||~SEMANITC~||://semantic.min.css'>", "<link rel='stylesheet' type='text/css' href='http://dll/empty.css'>")
            inject_head = inject_head.Replace("<script type='text/javascript' src='||~SEMANITC~||://semantic.min.js'></script>", "<script type='text/javascript' src='http://dll/empty.js'></script>")
        End If

        Dim style_file As String = ""

        ' Auto-scaling selects the 1080 stylesheet; otherwise the no-scale one is used. Both the
        ' commented and the bare style token are replaced.
        If g_WebUI._autoScaleUI Then
            style_file = "inject_head_1080.css"
        Else
            style_file = "inject_head_no_scale.css"
        End If

        Dim css As String = readLocalTextResource(style_file)

        inject_head = inject_head.Replace("/*||~HEAD~STYLES||*/", css)
        inject_head = inject_head.Replace("||~HEAD~STYLES||", css)

        ' "/" gives a Double. For a height of 1080 the toast top is (1080-50)/2 = 515px; for 1081
        ' it is 515.5px.
        inject_head = inject_head.Replace("/*|~TOAST_TOP~|*/", $"{(g_WebUI._targetFixedResolutionHeight - 50) / 2}px").Replace("|~TOAST_TOP~|", $"{(g_WebUI._targetFixedResolutionHeight - 50) / 2}px")

        Return inject_head

    End Function

    ''' <summary>
    ''' Reflects the flag set by handleMasterPageDirective for this request.
    ''' </summary>
    Public ReadOnly Property HasMasterPage() As Boolean
        Get
            Return _hasMasterPage
        End Get
    End Property


    ''' <summary>
    ''' Places the page's content into the master's zones matched by data-content-id. It moves loose
    ''' script, style, link and include tags, child-page styles and scripts, and eui-view elements
    ''' into the master. It returns "" when the master has no zones.
    ''' </summary>
    Private Function mergeThisPageIntoTheMaster(thisPageMarkup As String, ByRef masterPageMarkup As String) As String

        Dim viewsMarkup As String = ""

        Dim masterPageDOM As New HtmlAgilityPack.HtmlDocument()
        masterPageDOM.LoadHtml(masterPageMarkup)

        ' The master's jalsarix-content element receives the main zone, marked with
        ' data-main-content so it is recognised below as the zone for the page's main content.
        Dim contentTR As String = "<div class='ui basic segment content main-content eui-main-content eui main content' data-content-id='main' data-main-content='true' style='overflow-x: hidden'></div>"
        Dim contentNode As HtmlAgilityPack.HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//jalsarix-content")

        If Not contentNode Is Nothing Then
            contentNode.InnerHtml = contentTR
        End If

        Dim prepPageDOM As New HtmlAgilityPack.HtmlDocument()
        prepPageDOM.LoadHtml(thisPageMarkup)
        ' A root template supplies the page attributes and is rewritten into a div that keeps its
        ' class and style. Double quotes are turned into single quotes so they fit the
        ' double-quoted attributes.
        Dim templateTag As HtmlAgilityPack.HtmlNode = prepPageDOM.DocumentNode.SelectSingleNode($"/template")

        If Not templateTag Is Nothing Then
            Me.getPageAttributes(templateTag)
            prepPageDOM = Nothing

            prepPageDOM = New HtmlDocument
            Dim newPagemarkup As String = ""

            Dim style As String = templateTag.GetAttributeValue("style", "")

            If style.Length > 0 Then
                style = style.Replace($"""", "'")
                style = $"style=""{style}"""
            End If

            Dim cls As String = templateTag.GetAttributeValue("class", "")

            If cls.Length > 0 Then
                cls = cls.Replace($"""", "'")
                cls = $"class=""{cls}"""
            End If

            ' For example, template class="ui grid" with no style becomes <div class="ui grid" >
            ' followed by the template's inner markup and </div>.
            newPagemarkup = $"<div {cls} {style}>{templateTag.InnerHtml}</div>"

            prepPageDOM.LoadHtml(newPagemarkup)


        Else
            ' Without a template, the page is used as it is and a warning is queued for the
            ' console.
            g_WebUI.addPendingConsoleMsg("Alchemium WARNING: HTML pages should be wrapped in a <template> tag.", ConsoleMsg.eui_Warning)
        End If

        'First, find the first non html or script node without a data-content-id attribute set and set them to "main".
        Dim firstContentNodes As HtmlNodeCollection = prepPageDOM.DocumentNode.SelectNodes("*")

        ' The first top-level element that is not a non-visual tag and has no data-content-id
        ' becomes the main content. Elements that already carry an id are skipped, and the search
        ' continues.
        If Not firstContentNodes Is Nothing Then

            For Each firstContentNode As HtmlNode In firstContentNodes

                If Not firstContentNode.Name.ToLower.StartsWith("eui-") AndAlso
                    Not firstContentNode.Name.ToLower = "include" AndAlso
                    Not firstContentNode.Name.ToLower = "script" AndAlso
                    Not firstContentNode.Name.ToLower = "style" AndAlso
                    Not firstContentNode.Name.ToLower.StartsWith("electric") And
                    Not firstContentNode.Name.ToLower.StartsWith("head") And
                    Not firstContentNode.Name.ToLower.StartsWith("link") Then

                    If firstContentNode.GetAttributeValue("data-content-id", "").Length = 0 Then
                        firstContentNode.SetAttributeValue("data-content-id", "main")

                        'if scrolling allowed, attach eui-page
                        Dim existingClasses As String = firstContentNode.GetAttributeValue("class", "")
                        ' With scroll bars allowed, the eui-page class is prepended to the main
                        ' element's classes unless it is already there.
                        If g_WebUI.allowScrollBars AndAlso Not existingClasses.ToLower.Contains("eui-page") Then
                            firstContentNode.SetAttributeValue("class", $"eui-page {existingClasses}")
                        End If

                        ' The marked markup is stored back into thisPageMarkup, because the link
                        ' and script scan near the end reloads from it.
                        thisPageMarkup = prepPageDOM.DocumentNode.OuterHtml
                        prepPageDOM.LoadHtml(thisPageMarkup)

                        Exit For

                    End If

                Else
                    Continue For   'these are non-visual tags. ignore them.
                End If

            Next

        Else
            ' When the page has no top-level elements, a div with data-content-id "main" is built
            ' from the document's markup and appended.
            Dim cont_section As New HtmlNode(HtmlNodeType.Element, prepPageDOM, 0)

            cont_section.Name = "div"
            cont_section.SetAttributeValue("data-content-id", "main")
            cont_section.InnerHtml = prepPageDOM.DocumentNode.OuterHtml

            prepPageDOM.DocumentNode.AppendChild(cont_section)

        End If

        ' Top-level include, script, style, head, link and electric* elements are gathered. The
        ' gathered markup is added to every zone that receives content.
        Dim allMiscTags As HtmlNodeCollection = prepPageDOM.DocumentNode.SelectNodes("*")
        Dim miscTags As String = ""

        If Not allMiscTags Is Nothing Then
            For Each tg As HtmlNode In allMiscTags


                If tg.Name.ToLower = "include" OrElse
                    tg.Name.ToLower = "script" OrElse
                    tg.Name.ToLower = "style" OrElse
                    tg.Name.ToLower = "head" OrElse tg.Name.ToLower.StartsWith("electric") OrElse
                    tg.Name.ToLower = "link" Then

                    miscTags &= tg.OuterHtml

                End If


            Next

        End If


        ' All eui-view elements, at any depth, are appended to the end of the master's body below.
        Dim views As HtmlNodeCollection = prepPageDOM.DocumentNode.SelectNodes("//eui-view")

        If Not views Is Nothing Then

            For Each view As HtmlNode In views
                viewsMarkup &= view.OuterHtml
            Next

        End If


        ' Master zones are indexed by their data-content-id, and the first element with a given id
        ' wins. Errors on a single zone are caught and the zone is skipped.
        Dim prepocessedContentNodes As HtmlNodeCollection = masterPageDOM.DocumentNode.SelectNodes($"//*[@data-content-id]")
        Dim contentReplacements As New Dictionary(Of String, HtmlNode)
        Dim firstContentZoneIdentifier As String = ""
        Dim handleTop As String = ""
        Dim handleBottom As String = ""
        Dim handleMain As String = ""
        If Not prepocessedContentNodes Is Nothing Then
            For Each mainContent As HtmlNode In prepocessedContentNodes
                Try

                    Dim dContentID As String = mainContent.GetAttributeValue("data-content-id", "")
                    If Not dContentID Is Nothing Then
                        If dContentID.Length > 0 Then

                            If Not contentReplacements.ContainsKey(dContentID) Then
                                contentReplacements.Add(dContentID, mainContent)
                            End If


                            ' The zone marked data-main-content records its id, its include
                            ' children, and the inner markup of jalsarix-top and jalsarix-bottom.
                            ' A later main zone overwrites these values.
                            If mainContent.GetAttributeValue("data-main-content", "false").ToLower = "true" Then
                                Dim mainContentIncludes As HtmlNodeCollection = mainContent.SelectNodes("include")

                                If Not mainContentIncludes Is Nothing Then
                                    For Each incl As HtmlNode In mainContentIncludes
                                        handleMain = $"{handleMain}{incl.OuterHtml}"
                                    Next
                                Else
                                    handleMain = ""
                                End If


                                ' firstContentZoneIdentifier stays "" when no zone is marked as
                                ' main, so no page zone is treated as main below.
                                firstContentZoneIdentifier = dContentID
                                Dim topReplacement As HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//jalsarix-top")
                                If Not topReplacement Is Nothing Then
                                    handleTop = topReplacement.InnerHtml
                                Else
                                    handleTop = ""
                                End If
                                Dim bottomReplacement As HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//jalsarix-bottom")

                                If Not bottomReplacement Is Nothing Then
                                    handleBottom = bottomReplacement.InnerHtml
                                Else
                                    handleBottom = ""
                                End If

                            End If

                        End If
                    End If

                Catch ex As Exception

                End Try
            Next
        End If

        ' Page zones are matched to master zones by id; page zones with ids the master lacks are
        ' ignored.
        If contentReplacements.Count > 0 Then

            Dim unprocessedContentNodes As HtmlNodeCollection = prepPageDOM.DocumentNode.SelectNodes($"//*[@data-content-id]")

            If Not unprocessedContentNodes Is Nothing Then
                ' Main goes last, so the other zones' content has left it by then.
                For Each mainContent As HtmlNode In unprocessedContentNodes.OrderBy(Function(n) n.GetAttributeValue("data-content-id", "") = firstContentZoneIdentifier)

                    Dim dContentID As String = mainContent.GetAttributeValue("data-content-id", "")

                    If dContentID.Length > 0 AndAlso contentReplacements.ContainsKey(dContentID) AndAlso mainContent.OuterHtml.Length > 0 Then

                        Dim inject_main_content As String = ""
                        ' Only the main zone is prefixed with the built-in inject_main_content
                        ' markup.
                        If dContentID = firstContentZoneIdentifier AndAlso firstContentZoneIdentifier.Length > 0 Then
                            inject_main_content = readLocalTextResource("inject_main_content.html")
                        Else
                            inject_main_content = ""
                        End If

                        If dContentID = firstContentZoneIdentifier AndAlso firstContentZoneIdentifier.Length > 0 Then
                            'This value holds the previous page content THATS currently on the page. Since the page redraws top down, we know this is always the main content div.
                            'now we inject the PARENT (master page) top/N content here.
                            Dim previousContent As String = ""

                            ' The master's main-zone includes are appended inside the page's main
                            ' element, so they travel with it.
                            If handleMain.Length > 0 Then
                                mainContent.InnerHtml = $"{mainContent.InnerHtml}{handleMain}"
                            End If

                            previousContent = mainContent.OuterHtml
                            'now CONcat TOP + body + previous + BOTTOM
                            contentReplacements(dContentID).InnerHtml = $"{inject_main_content}{handleTop}{miscTags}{previousContent}{handleBottom}"
                        Else
                            'inject some kind of notification here that additional content was left over that is no longer in use.
                            contentReplacements(dContentID).InnerHtml = $"{contentReplacements(dContentID).InnerHtml}{miscTags}{mainContent.OuterHtml}"
                            ' Other zones get the misc tags plus the page element, appended to
                            ' their existing content. The element is then removed from the page,
                            ' so it does not also appear inside the main content.
                            mainContent.Remove()

                        End If
                    End If

                Next
            End If

        End If

        ' The reload uses thisPageMarkup as it stood after main marking, so the zone moves above
        ' do not affect the style and script scan.
        prepPageDOM.LoadHtml(thisPageMarkup)

        Dim links As HtmlNodeCollection = prepPageDOM.DocumentNode.SelectNodes("//link")
        Dim inlineStyles As String = ""
        If Not links Is Nothing Then

            For Each lnk As HtmlNode In links

                Dim href As String = lnk.GetAttributeValue("href", "")

                ' Only link elements with an href and type text/css are copied into the master
                ' head.
                If href.Length > 0 AndAlso lnk.GetAttributeValue("type", "").ToLower = "text/css" Then
                    inlineStyles &= vbTab & "<!-- style tag Injected via child page -->" & vbCrLf & vbTab & lnk.OuterHtml
                End If

            Next

        End If

        If inlineStyles.Length > 0 Then
            Dim tag As HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//head")
            tag.InnerHtml &= inlineStyles & vbCrLf
            Debug.Print(inlineStyles)
        End If


        Dim scripts As HtmlNodeCollection = prepPageDOM.DocumentNode.SelectNodes("//script")
        Dim inlineScripts As String = ""

        If Not scripts Is Nothing Then
            For Each scrpt As HtmlNode In scripts
                Dim src As String = scrpt.GetAttributeValue("src", "")
                If src.Length > 0 AndAlso Not src.StartsWith("http://") AndAlso scrpt.GetAttributeValue("type", "").ToLower = "text/javascript" Then
                    inlineScripts &= vbTab & "<!-- Injected via child page -->" & vbCrLf & vbTab & scrpt.OuterHtml
                End If
            Next
        End If

        If inlineScripts.Length > 0 Then

            Dim tag As HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//head")
            tag.InnerHtml &= inlineScripts & vbCrLf

            Debug.Print(inlineScripts)

        End If

        ' A font size other than 1 becomes a body zoom. For example, 1.25 appends ";zoom:1.25
        ' !important" to the body's style.
        If g_WebUI._fontSize <> 1 Then

            Dim tag As HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//body")
            Dim styles As String = tag.GetAttributeValue("style", "")
            styles &= $";zoom:{g_WebUI._fontSize} !important"
            tag.SetAttributeValue("style", styles)

        End If

        If viewsMarkup.Length > 0 Then
            Dim bodyTag As HtmlNode = masterPageDOM.DocumentNode.SelectSingleNode("//body")
            bodyTag.InnerHtml &= viewsMarkup
        End If

        ' A master without any data-content-id zone gives "" after a beep; processMarkupDirectives
        ' then continues with that empty string.
        If contentReplacements.Count > 0 Then
            Return masterPageDOM.DocumentNode.OuterHtml
        Else
            Beep()
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Copies the template's declarative page settings to g_WebUI and keeps background-img for the
    ''' background layers in ProcessRequestAsync.
    ''' </summary>
    Private Sub getPageAttributes(templateNode As HtmlNode)

        ' Attribute text is converted implicitly to Boolean. Missing attributes default to not
        ' full screen, added to history, and navigation enabled.
        Dim fullScreen As Boolean = templateNode.GetAttributeValue("full-screen", "false")
        Dim page_loc_add_attrib As Boolean = templateNode.GetAttributeValue("add-to-history", "true")
        Dim page_nav_disabled As Boolean = templateNode.GetAttributeValue("disable-nav", "false")
        Me._pageAttributeBackgroundImage = templateNode.GetAttributeValue("background-img", "")
        g_WebUI.SetDeclarativePageState(fullScreen, page_loc_add_attrib, page_nav_disabled)

        'additional args may be added here.

    End Sub

    ''' <summary>
    ''' Prepends the resource named by each data-include attribute to that element's content. Any
    ''' exception makes the whole page come back as "".
    ''' </summary>
    Private Function mergeDataAttributeIncludes(thisPageMarkup As String) As String

        Try


            Dim doc As New HtmlDocument()
            doc.LoadHtml(thisPageMarkup)


            ' Elements are selected before any content is inserted, so data-include attributes
            ' inside included content are not expanded in this call.
            Dim nodes As HtmlNodeCollection = doc.DocumentNode.SelectNodes($"//*[@data-include]")

            If Not nodes Is Nothing Then

                For Each node As HtmlNode In nodes

                    Dim includePath As String = node.GetAttributeValue("data-include", "")
                    Dim nodeContent As String = ""

                    ' ReadResourcesFromDisk chooses between the app directory and embedded
                    ' resources, as it does for pages.
                    If _webUI.ReadResourcesFromDisk Then
                        nodeContent = readTextResourceFromDisk("app", includePath, _webUI.AppDir, "")

                    Else

                        nodeContent = readTextResource("app", includePath, "")

                    End If

                    ' Included content goes before whatever the element already contains.
                    node.InnerHtml = $"{nodeContent}{node.InnerHtml}"

                Next

            End If

            Return doc.DocumentNode.OuterHtml
        Catch ex As Exception
            Return ""
        End Try


    End Function


End Class
