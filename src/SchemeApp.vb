Imports CefSharp
''' <summary>
''' Serves each request for a custom scheme by turning its URL into a stream. Markup goes through
''' processMarkupDirectives, and anything else is read from disk, the temp folder, the
''' application-data folder, a drive path or the entry assembly. The result fills the inherited
''' ResourceHandler fields (Stream, length, MIME type, status) before the callback is continued or
''' cancelled.
''' </summary>
Public Class SchemeApp
    Inherits ResourceHandler

    Private ReadOnly _webUI As JalsaRix.WebUI = Nothing
    Private ReadOnly _filesystem As Boolean = False
    Public Sub New(webUI As JalsaRix.WebUI)
        MyBase.New()
        _webUI = webUI
    End Sub

    Public Sub New(webUI As JalsaRix.WebUI, Optional filesystem As Boolean = False)
        MyBase.New()
        _filesystem = filesystem
        _webUI = webUI
    End Sub

    ''' <summary>
    ''' This should basically call the callback / continue when the operation completes
    ''' except if the operation completes synchronously, then return Continue from this function
    ''' to say we will handle the call back / continue or Cancel to cancel
    ''' </summary>
    ''' <param name="request"></param>
    ''' <param name="callback"></param>
    ''' <returns></returns>
    Public Overrides Function ProcessRequestAsync(request As IRequest, callback As ICallback) As CefReturnValue
        If request.Url.Contains("test") Then

        End If
        Dim url As String = request.Url
        Dim query_string As String = ""
        ' resource is used only for its extension and for the embedded-resource lookup at the end,
        ' because every disk branch works from request.Url directly.
        Dim resource = Utils.getResourceNameFromURL(url, query_string)

        Utils.GetProperFileNameCaseInAssembly(resource, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly())
        ' The extension is lower-cased with its dot removed, so "Page.JSX" gives "jsx". That value
        ' is the key for both the override below and Cef.GetMimeType.
        Dim extension = System.IO.Path.GetExtension(resource).ToLower().Replace(".", "")
        Dim customMimeType = ""

        ' Only jsx gets an explicit type, and every other extension is resolved by Cef.GetMimeType
        ' when the response is built.
        Select Case extension
            Case "jsx"
                customMimeType = "application/javascript"
        End Select
        Using callback 'Dispose the callback after we're done, it also happens to contain a WeakReference to the Scheme Handler
            Dim resourceStream As System.IO.Stream = Nothing
            ' Markup is detected from the URL and read as text so that include tags and
            ' cache-busting can be applied before it is turned back into a stream, while the other
            ' branches pass raw bytes through.
            If Utils.isHTMLMimeType(request.Url) Then
                resourceStream = Utils.convertStringToStream(processMarkupDirectives(request.Url))
            Else
                '' disk:// app:// app::// http://app/ fs:// applicationdata://

                '' http: //app/file://tmp//t.jsx original request
                '' tmp://t.jsx Converted URL


                Dim _resourceURL As String = ""
                _resourceURL = request.Url
                If _webUI.ReadResourcesFromDisk OrElse _resourceURL.StartsWith("disk://") OrElse _resourceURL.StartsWith("tmp://") OrElse _resourceURL.StartsWith("applicationdata://") OrElse _resourceURL.StartsWith("fs://") OrElse _resourceURL.StartsWith("http://tmp/") OrElse _resourceURL.StartsWith("http://fs/") Then
                    Dim relDiskURL As String = ""
                    If _resourceURL.StartsWith("disk://") Then
                        relDiskURL = _resourceURL
                        relDiskURL = relDiskURL.Replace("disk://", "").Replace("/", "\")
                        ' A path that already holds a "\disk\" segment is left without the extra
                        ' prefix.
                        If Not relDiskURL.Contains("\disk\") Then 'THIS HACK MAY HAVE IMPLICATIONS
                            relDiskURL = String.Format("disk\{0}", relDiskURL)
                        End If
                        ' Only one trailing separator is trimmed.
                        If relDiskURL.EndsWith("\") Then
                            relDiskURL = Strings.Left(relDiskURL, relDiskURL.Length - 1)
                        End If
                        ' Only %20 is decoded, so any other percent escape stays in the path as
                        ' written.
                        relDiskURL = relDiskURL.Replace("%20", " ")
                        resourceStream = Utils.readResourceFromDiskAbsolutePath(IO.Path.Combine(_webUI.AppDir, relDiskURL))
                    ElseIf _resourceURL.StartsWith("tmp://") Then
                        relDiskURL = _resourceURL
                        relDiskURL = relDiskURL.Replace("tmp://", "").Replace("/", "\")
                        relDiskURL = IO.Path.Combine(ModGlobals.g_WebUI.AppData_temp_dir, relDiskURL)
                        If relDiskURL.EndsWith("\") Then
                            relDiskURL = Strings.Left(relDiskURL, relDiskURL.Length - 1)
                        End If
                        relDiskURL = relDiskURL.Replace("%20", " ")
                        resourceStream = Utils.readResourceFromDiskAbsolutePath(relDiskURL)
                    ElseIf _resourceURL.StartsWith("fs://") Then
                        resourceStream = Utils.readResourceFromDiskAbsolutePath(getFSDiskPath(_resourceURL))
                    ElseIf _resourceURL.StartsWith("http://tmp/") Then
                        _resourceURL = String.Format("tmp://{0}", _resourceURL.Replace("http://tmp/", ""))
                        relDiskURL = _resourceURL
                        relDiskURL = relDiskURL.Replace("tmp://", "").Replace("/", "\")
                        relDiskURL = IO.Path.Combine(ModGlobals.g_WebUI.AppData_temp_dir, relDiskURL)
                        If relDiskURL.EndsWith("\") Then
                            relDiskURL = Strings.Left(relDiskURL, relDiskURL.Length - 1)
                        End If
                        relDiskURL = relDiskURL.Replace("%20", " ")
                        resourceStream = Utils.readResourceFromDiskAbsolutePath(relDiskURL)

                    ElseIf _resourceURL.StartsWith("http://fs/") Then
                        _resourceURL = String.Format("fs://{0}", _resourceURL.Replace("http://fs/", ""))

                        resourceStream = Utils.readResourceFromDiskAbsolutePath(getFSDiskPath(_resourceURL))
                    ElseIf _resourceURL.StartsWith("applicationdata://") Then
                        resourceStream = Utils.readResourceFromDiskAbsolutePath(Utils.applicationDataURLToDiskFile(_resourceURL))
                    ElseIf _resourceURL.StartsWith("http://app/") OrElse _resourceURL.StartsWith("http://clr/") OrElse _resourceURL.StartsWith("http://eui/") Then
                        _resourceURL = "app://" & _resourceURL.Substring("http://app/".Length) ' the factory sends http://clr/ and http://eui/ files here too
                        resourceStream = Utils.readResourceFromDisk("app", _resourceURL, _webUI.AppDir)
                    ElseIf _resourceURL.StartsWith("app://") Then
                        resourceStream = Utils.readResourceFromDisk("app", _resourceURL, _webUI.AppDir)
                    End If
                Else
                    ' Outside disk mode the embedded resource is looked up by the name derived
                    ' from the URL, and the format string yields that name unchanged.
                    resourceStream = Utils.getResourceStreamEXE(String.Format("{0}", resource))
                End If
            End If


            If resourceStream IsNot Nothing Then
                MyBase.Stream = resourceStream
                ' The stream is rewound so that the response is served from its first byte.
                MyBase.Stream.Position = 0
                MyBase.ResponseLength = MyBase.Stream.Length  'If ResponseLength is not set chunked encoding will be used
                If customMimeType.Length > 0 Then
                    MyBase.MimeType = customMimeType
                Else
                    MyBase.MimeType = Cef.GetMimeType(extension)
                End If
                MyBase.StatusCode = 200
                MyBase.Stream = resourceStream
                ' The request completes synchronously: the callback is continued and Continue is
                ' returned, both inside the Using block, so the callback is disposed only after it
                ' has been signalled.
                callback.Continue()
                Return CefReturnValue.Continue
            End If

            callback.Cancel()
            Return CefReturnValue.Cancel
        End Using
    End Function
    Private Function getFSDiskPath(url As String) As String
        Dim returnValue As String = ""
        If IO.Path.DirectorySeparatorChar = "\"c Then url = url.ToLower() ' Windows paths ignore case; elsewhere they keep it
        ' Both lists are filled in the same loop, so the same index refers to the same drive in
        ' each. They live in shared globals, are built on first use and are not refreshed
        ' afterwards.
        If g_UserDiskDrives Is Nothing Then
            g_UserDiskDrives = New List(Of String)
            g_UserDiskDrivesMatch = New List(Of String)
            For Each itm As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                ''/ Cdrom etc can cause exceptions but I can't see it now

                g_UserDiskDrivesMatch.Add(itm.RootDirectory.Name.ToLower().Replace(":\", "\"))
                g_UserDiskDrives.Add(itm.RootDirectory.Name.ToLower())
            Next
        End If
        returnValue = url.Replace("fs://", "").Replace("/", "\")
        'Remove any query string...
        If returnValue.Contains("?") = True Then returnValue = Split(returnValue, "?")(0)
        Dim _FileDone As Boolean = IO.Path.DirectorySeparatorChar = "/"c ' off Windows, fs://dir/f is the plain path /dir/f
        ' Marking the path done up front makes it skip drive matching and the AppDir fallback.
        If _FileDone Then returnValue = "\" & returnValue
        Dim count As Integer = 0
        For Each itm In g_UserDiskDrivesMatch
            ' Matching is a plain prefix test in drive order, and the first drive that matches
            ' wins.
            If Not _FileDone AndAlso returnValue.StartsWith(itm) Then
                returnValue = g_UserDiskDrives(count) & returnValue.Substring(itm.Length)
                _FileDone = True
                Exit For
            End If
            count += 1
        Next
        If _FileDone = False Then
            returnValue = IO.Path.Combine(g_WebUI.AppDir, returnValue)
        End If
        If returnValue.EndsWith("\") Then
            returnValue = Strings.Left(returnValue, returnValue.Length - 1)
        End If
        returnValue = returnValue.Replace("%20", " ")
        Return returnValue
    End Function

    ''' <summary>
    ''' Gets markup text for a URL from disk, the temp folder, a drive path, application data or
    ''' embedded resources, then runs the include-tag and cache-bust passes over it. A binary MIME
    ''' type leaves the text empty, so both passes then run on "".
    ''' </summary>
    Private Function processMarkupDirectives(url As String) As String
        Dim _htmlContent As String = ""
        If Utils.isBinaryMimeType(url) Then
        ElseIf url.StartsWith("applicationdata://") Then
            _htmlContent = Utils.readResourceFromDiskAbsolutePathAsString(Utils.applicationDataURLToDiskFile(url))
        Else
            If (_webUI.ReadResourcesFromDisk OrElse url.StartsWith("disk://")) And url.StartsWith("tmp://") = False And url.StartsWith("fs://") = False Then
                If url.StartsWith("disk://") Then
                    url = url.Replace("disk://", "app://")
                End If
                url = url.Replace("http://app/", "app://")
                _htmlContent = Utils.readTextResourceFromDisk("app", url, _webUI.AppDir)
            ElseIf url.StartsWith("tmp://") Then
                Dim relDiskURL As String = ""
                relDiskURL = url
                relDiskURL = relDiskURL.Replace("tmp://", "").Replace("/", "\")
                relDiskURL = IO.Path.Combine(ModGlobals.g_WebUI.AppData_temp_dir, relDiskURL)
                If relDiskURL.EndsWith("\") Then
                    relDiskURL = Strings.Left(relDiskURL, relDiskURL.Length - 1)
                End If
                relDiskURL = relDiskURL.Replace("%20", " ")
                If url.StartsWith("disk://") Then
                    url = url.Replace("disk://", "app://")
                End If
                ' When AppData_temp_dir is an absolute path, relDiskURL is already rooted, so
                ' Path.Combine returns it and AppDir is ignored.
                _htmlContent = Utils.readResourceFromDiskAbsolutePathAsString(IO.Path.Combine(_webUI.AppDir, relDiskURL))
            ElseIf url.StartsWith("fs://") Then
                _htmlContent = Utils.readResourceFromDiskAbsolutePathAsString(getFSDiskPath(url))
            Else
                If _webUI.ReadResourcesFromDisk = False AndAlso url.StartsWith("applicationdata://") = False Then
                    ' This branch is reached only outside disk mode, because disk mode sends every
                    ' other URL through the first branch.
                    _htmlContent = Utils.readTextResource("app", url, "")
                End If
            End If
        End If
        '' The below may not be required.
        _htmlContent = Utils.handleIncludeTags(_htmlContent)
        _htmlContent = Utils.handleCacheBust(_htmlContent)


        Return _htmlContent
    End Function

End Class
