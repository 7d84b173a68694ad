' Resolves the app's URLs to embedded manifest resources or to files under an application
' directory, reads them as text, bytes or streams, and rewrites page HTML before it is served.
' Resource lookups go through GetProperFileNameCaseInAssembly, which recovers how a resource name
' is cased in the manifest so the read helpers can rebuild the full name or match it by suffix.
' Disk lookups go through getFileNameFromURL, which lowercases the path and refuses files outside
' the given directory. handleIncludeTags, handleDefaultScriptTag, handleCacheBust and cacheBust
' each take an HTML string and return a rewritten one, so they can be applied one after another to
' the same page. handleIncludeTags also creates handler objects from the entry assembly's types
' and registers them in g_WebUI._dicIncludeHandlers, which stops a second include with the same
' key from being set up again. Two shared concurrent dictionaries cache text across calls and
' threads, and nothing here clears them.
Imports System.IO
Imports System.Text
Imports CefSharp
Imports Newtonsoft.Json

''' <summary>
''' Every member is Shared, and the only state is the two caches and the simulateRunningAsEXE flag,
''' so calls from any thread see the same caches.
''' </summary>
Public Class Utils

    ''' <summary>
    ''' Read only by debuggerAttached. Setting it True makes debuggerAttached report False while a
    ''' debugger is attached, so handleIncludeTags, handleDefaultScriptTag and handleCacheBust take
    ''' the same paths they take in a release run.
    ''' </summary>
    Public Shared simulateRunningAsEXE As Boolean = False
    ''' <summary>
    ''' Filled only by readResourceFromDiskAbsolutePath and keyed by the URL string exactly as
    ''' passed in, before slash conversion. It holds text-file contents only; binary files are not
    ''' stored. Once an entry exists it is served from then on, because the cache is checked before
    ''' the disk.
    ''' </summary>
    Public Shared _resourceCache As New Concurrent.ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Filled by readLocalTextResource and keyed by the case-corrected resource name, not the name
    ''' the caller passed. Whatever the read produced is stored, including "" after an error.
    ''' </summary>
    Friend Shared _textResourceCache As New Concurrent.ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Selects the assembly for extractBinaryResource: ra_Executing reads this code's own assembly,
    ''' and any other value reads the entry assembly.
    ''' </summary>
    Public Enum ResourceAssembly
        ra_Entry = 1
        ra_Executing = 2
    End Enum

    Public Shared Function dictionaryFromURL(url As String) As Dictionary(Of String, Object)
        '
        Dim returnVal As New Dictionary(Of String, Object)
        '
        Dim qs As String = getQueryStringFromURL(url)
        Dim qColl As System.Collections.Specialized.NameValueCollection = Nothing
        ' An empty query leaves qColl as Nothing, so the result is an empty dictionary rather than
        ' an error.
        If qs.Length > 0 Then
            qColl = System.Web.HttpUtility.ParseQueryString(qs)
        End If
        '
        If Not qColl Is Nothing Then
            For Each key As String In qColl.AllKeys
                '
                If returnVal.ContainsKey(key) Then
                    returnVal.Remove(key)
                End If
                '
                If IsNumeric(qColl(key)) Then
                    ' Val returns a Double, so "7" is stored as 7.0 and "3.5" as 3.5; any value
                    ' IsNumeric rejects stays a String.
                    returnVal.Add(key, Val(qColl(key)))
                Else
                    returnVal.Add(key, qColl(key))
                End If

            Next
        End If
        '
        Return returnVal
    End Function
    ''' <summary>
    ''' Same conversion as dictionaryFromURL, but for a query string the caller already has, with or
    ''' without its leading "?". qs must not be Nothing, because its Length is read first.
    ''' </summary>
    Public Shared Function dictionaryFromQueryString(qs As String) As Dictionary(Of String, Object)
        Dim returnVal As New Dictionary(Of String, Object)
        Dim qColl As System.Collections.Specialized.NameValueCollection = Nothing
        If qs.Length > 0 Then
            qColl = System.Web.HttpUtility.ParseQueryString(qs)
        End If

        If Not qColl Is Nothing Then
            For Each key As String In qColl.AllKeys
                If returnVal.ContainsKey(key) Then
                    returnVal.Remove(key)
                End If

                If IsNumeric(qColl(key)) Then
                    returnVal.Add(key, Val(qColl(key)))
                Else
                    returnVal.Add(key, qColl(key))
                End If
            Next
        End If

        Return returnVal
    End Function

    ''' <summary>
    ''' Returns the bytes of the first entry-assembly resource whose full manifest name contains
    ''' fileName anywhere, in the order GetManifestResourceNames lists them. The test is a
    ''' case-sensitive substring match, so "logo.png" matches both "App.img.logo.png" and
    ''' "App.img.biglogo.png", and whichever is listed first is returned. No match gives Nothing.
    ''' </summary>
    Public Shared Function GetResourceAsByteArray(fileName As String) As Byte()
        '
        Dim GetAllBytes As Byte() = Nothing
        '
        Dim assem As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
        ' Only the entry assembly's resources are searched, not the assembly this code lives in.
        For Each resName As String In assem.GetManifestResourceNames()
            If resName.Contains(fileName) Then
                Using Stream As Stream = assem.GetManifestResourceStream(resName)
                    If Not (Stream Is Nothing) Then
                        ' The buffer is sized from Stream.Length, so the resource must fit in an
                        ' Integer-sized array; CInt throws OverflowException beyond that.
                        ReDim GetAllBytes(CInt(Stream.Length) - 1)
                        Stream.Read(GetAllBytes, 0, CInt(Stream.Length))
                        Return GetAllBytes
                    Else
                        Return Nothing
                    End If
                End Using
            End If
        Next
        '
        Return Nothing
        '
    End Function

    Public Shared Function getResourceNameFromURL(ByVal url As String, Optional ByRef queryString As String = "") As String
        '
        ' we translate .ts references over to .js references on the client
        ' so now lets do that here on server side to find a corresponding resource
        '
        If url.Contains(".ts") Then
            ' String.Replace swaps every ".ts" in the URL, not only the one in the last segment.
            If url.EndsWith(".ts") Then
                url = url.Replace(".ts", ".js")
            ElseIf url.Contains(".ts/?") Then
                url = url.Replace(".ts/?", ".js/?")
            ElseIf url.Contains(".ts?") Then
                url = url.Replace(".ts?", ".js?")
            End If
        End If
        '
        If url.EndsWith("/") Then
            url = Microsoft.VisualBasic.Left(url, url.Length - 1)
        End If
        '
        If url.Contains("?") Then
            ' Only the first two parts are kept, so anything after a second "?" is lost from
            ' queryString.
            Dim parts() As String = url.Split(CChar("?"))
            url = parts(0)
            queryString = parts(1)
        End If
        '
        If url.EndsWith("/") Then
            ' This second trim handles URLs like "main.js/?a=1", whose slash becomes trailing only
            ' once the query has been cut off.
            url = Microsoft.VisualBasic.Left(url, url.Length - 1)
        End If
        '
        Dim backwards() As String
        backwards = Split(url, "/")
        getResourceNameFromURL = backwards(UBound(backwards))
        '
        If getResourceNameFromURL.Contains("?") Then
            Dim i As Integer = InStr(getResourceNameFromURL, "?")
            getResourceNameFromURL = Microsoft.VisualBasic.Left(getResourceNameFromURL, i - 1)
        End If
        '
        If getResourceNameFromURL.Contains("#") Then
            ' A fragment is dropped from the returned name, e.g. "page.html#top" gives
            ' "page.html"; queryString is not touched by this step.
            Dim i As Integer = InStr(getResourceNameFromURL, "#")
            getResourceNameFromURL = Microsoft.VisualBasic.Left(getResourceNameFromURL, i - 1)
        End If
        '
    End Function

    Public Shared Function getFileNameFromURL(ByVal scheme As String, ByVal url As String, ByVal appDir As String, Optional ByRef queryString As String = "") As String
        '
        Dim qs As String = ""
        Dim returnVal As String = ""
        '
        If url.Contains("/") Then
            url = url.ToLower()
            If (url.EndsWith("/")) Then
                url = Microsoft.VisualBasic.Left(url, url.Length - 1)
            End If
            '
            If url.Contains("?") Then
                Dim parts() As String = url.Split(CChar("?"))
                url = parts(0)
                queryString = parts(1)
            End If
            '
            returnVal = url
            ' appDir is inserted as given, not lowercased, so only the part that came from the URL
            ' is in lower case.
            returnVal = returnVal.Replace(String.Format("{0}://", scheme), appDir + "\")
            returnVal = returnVal.Replace("/", "\")
        End If
        '
        If My.Computer.FileSystem.FileExists(returnVal) AndAlso isPathInsideFolder(returnVal, appDir) Then
            ' Reached only when the file exists and the containment check passes. A path whose
            ' ".." segments resolve outside appDir fails the check even if the file exists.
            Return returnVal
        Else
            Return ""
        End If

        '
    End Function

    ''' <summary>
    ''' Both paths are normalized with GetFullPath, which collapses "." and ".." segments, and are
    ''' then compared as prefixes ignoring case. Appending "\" to baseDir first means
    ''' "C:\App2\x.html" is not treated as inside "C:\App". Any exception from a malformed path
    ''' counts as outside.
    ''' </summary>
    Private Shared Function isPathInsideFolder(filePath As String, baseDir As String) As Boolean
        Try
            Dim baseFull As String = Path.GetFullPath(baseDir & "\")
            Dim fileFull As String = Path.GetFullPath(filePath)
            Return fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses g_WebUI.AppDir as the base directory; the query string found in the URL is discarded.
    ''' </summary>
    Public Shared Function getFileNameFromURL(ByVal scheme As String, ByVal url As String) As String
        '
        Return getFileNameFromURL(scheme, url, g_WebUI.AppDir)
        '
    End Function


    ''' <summary>
    ''' Reads an entry-assembly resource by file name. The name is case-corrected by
    ''' GetProperFileNameCaseInAssembly and then prefixed with the assembly name. The stream is
    ''' therefore found only when the resource's manifest prefix is the assembly name; otherwise the
    ''' method returns Nothing.
    ''' </summary>
    Public Shared Function readResourceAsBytes(ByVal resName As String) As Byte()
        '
        Dim returnBytes As Byte() = Nothing
        Dim GetAllBytes As Byte()
        '
        Dim assem As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly)
        Using Stream As Stream = assem.GetManifestResourceStream(System.Reflection.Assembly.GetEntryAssembly.GetName().Name & "." & properName)
            If Not (Stream Is Nothing) Then
                ReDim GetAllBytes(CInt(Stream.Length) - 1)
                Stream.Read(GetAllBytes, 0, Stream.Length)
                returnBytes = GetAllBytes
                '
            Else
                Return Nothing
            End If
        End Using
        '
        Return returnBytes
        '
    End Function

    ''' <summary>
    ''' Reads a resource from the executing assembly using the exact name
    ''' "&lt;AssemblyName&gt;.&lt;resName&gt;". There is no case correction or suffix search, so a
    ''' name differing only in case returns Nothing.
    ''' </summary>
    Friend Shared Function readResourceAsBytesLocal(ByVal resName As String) As Byte()
        '
        Dim returnBytes As Byte() = Nothing
        Dim GetAllBytes As Byte()
        '
        Dim assem As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Using Stream As Stream = assem.GetManifestResourceStream(System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & "." & resName)
            If Not (Stream Is Nothing) Then
                ReDim GetAllBytes(CInt(Stream.Length) - 1)
                Stream.Read(GetAllBytes, 0, Stream.Length)
                returnBytes = GetAllBytes
                '
            Else
                Return Nothing
            End If
        End Using
        '
        Return returnBytes
        '
    End Function

    Public Shared Function isBinaryMimeType(url As String) As Boolean
        '
        Dim ext As String = Path.GetExtension(getResourceNameFromURL(url)).Replace(".", "").ToLower
        '
        Select Case ext
            Case "html", "css", "js"
                Return False
            Case "png", "jpg", "gif", "woff2", "eot", "ttf", "woff"
                Return True
            Case Else
                Return True
        End Select
        '
    End Function

    ''' <summary>
    ''' Only the extension "html", in any case, returns True, so ".htm" pages count as non-HTML.
    ''' </summary>
    Public Shared Function isHTMLMimeType(url As String) As Boolean
        '
        Dim ext As String = Path.GetExtension(getResourceNameFromURL(url)).Replace(".", "").ToLower
        '
        If ext = "html" Then
            Return True
        Else
            Return False
        End If
        '
    End Function

    ''' <summary>
    ''' Resolves the URL through getFileNameFromURL, so a missing file or a file outside appDir
    ''' gives Nothing. Text types are read as a string and re-encoded as UTF-8 through CefSharp's
    ''' ResourceHandler.GetMemoryStream; everything else is returned as raw bytes.
    ''' </summary>
    Public Shared Function readResourceFromDisk(ByVal scheme As String, ByVal url As String, ByVal appDir As String) As System.IO.Stream
        '
        Dim fileName As String = getFileNameFromURL(scheme, url, appDir)
        '
        If fileName.Length > 0 Then
            If Not isBinaryMimeType(url) Then
                Return CefSharp.ResourceHandler.GetMemoryStream(My.Computer.FileSystem.ReadAllText(fileName), Encoding.UTF8, True)
            Else
                Return New MemoryStream(My.Computer.FileSystem.ReadAllBytes(fileName))
            End If
        Else
            Return Nothing
        End If
        '
    End Function

    ''' <summary>
    ''' Reads the whole stream from its current position. Disposing the StreamReader also closes the
    ''' stream that was passed in, so the caller cannot use it afterwards.
    ''' </summary>
    Public Shared Function convertStreamToString(stream As System.IO.Stream) As String
        '
        Dim returnVal As String = ""
        Using reader As New IO.StreamReader(stream)
            returnVal = reader.ReadToEnd
        End Using
        '
        Return returnVal
        '
    End Function

    ''' <summary>
    ''' Takes an absolute disk path written with either kind of slash and returns its contents as a
    ''' new MemoryStream, or Nothing when the file does not exist. Text types are cached in
    ''' _resourceCache under the original url and served from memory on later calls. Binary types
    ''' are read from disk again every time.
    ''' </summary>
    Public Shared Function readResourceFromDiskAbsolutePath(url As String) As System.IO.Stream
        '
        Dim fileName As String = url.Replace("/", "\").Replace("\"c, Path.DirectorySeparatorChar) ' "\" on Windows
        '
        If _resourceCache.ContainsKey(url) Then
            ' The cache is consulted before the disk, so a cached file keeps being served after it
            ' is changed or deleted. The slash conversion above turns the URL into a native path
            ' on either platform.
            Return convertStringToStream(_resourceCache.Item(url))
        ElseIf Not isBinaryMimeType(url) AndAlso My.Computer.FileSystem.FileExists(fileName) Then
            Dim contents As String = My.Computer.FileSystem.ReadAllText(fileName)
            _resourceCache.TryAdd(url, contents)
            Return convertStringToStream(contents)
        ElseIf My.Computer.FileSystem.FileExists(fileName) Then
            If fileName.Length > 0 Then
                Return New MemoryStream(My.Computer.FileSystem.ReadAllBytes(fileName))
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
        '
    End Function

    ''' <summary>
    ''' Reads an absolute path as text, with no cache and no text/binary check; a missing file gives
    ''' "".
    ''' </summary>
    Public Shared Function readResourceFromDiskAbsolutePathAsString(url As String) As String
        '
        Dim fileName As String = url.Replace("/", "\").Replace("\"c, Path.DirectorySeparatorChar) ' "\" on Windows
        '
        If My.Computer.FileSystem.FileExists(fileName) Then
            Return My.Computer.FileSystem.ReadAllText(fileName)
        Else
            Return ""
        End If
        '
    End Function

    ''' <summary>
    ''' Returns "" both for a URL that cannot be resolved under appDir and for an existing file
    ''' whose extension isBinaryMimeType treats as binary.
    ''' </summary>
    Public Shared Function readResourceFromDiskAsString(ByVal scheme As String, ByVal url As String, ByVal appDir As String) As String
        '
        Dim fileName As String = getFileNameFromURL(scheme, url, appDir)
        '
        If fileName.Length > 0 AndAlso Not isBinaryMimeType(url) Then
            Return My.Computer.FileSystem.ReadAllText(fileName)
        Else
            Return ""
        End If
        '
    End Function


    ''' <summary>
    ''' Finds how a resource name is actually cased in the manifest and returns it without its
    ''' prefix, so callers can rebuild the stored name or match it by suffix. An exact
    ''' case-insensitive match on "&lt;prefix&gt;.&lt;fileName&gt;" is tried first, then any name
    ''' ending with fileName. If neither matches, fileName comes back unchanged. Example: with
    ''' prefix "MyApp" and resource "MyApp.html.Index.html", fileName "html.index.HTML" returns
    ''' "html.Index.html".
    ''' </summary>
    Public Shared Function GetProperFileNameCaseInAssembly(fileName As String, assemblyNamespace As String, assembly As Reflection.Assembly) As String
        '
        ' If the assembly has an entrypoint, then its an EXE.
        ' in that case use the root namespace of the entrypoint's class as the resource prefix
        If Not (assembly.EntryPoint Is Nothing) Then

            ' The first segment of the entry point's declaring type is used, e.g. "MyApp" from
            ' "MyApp.My.MyApplication", and it can differ from the assembly name the caller
            ' passed. A declaring type with no namespace leaves the passed prefix in place.
            Dim myClassName As String = assembly.EntryPoint.DeclaringType.ToString
            If myClassName.Contains(".") Then
                assemblyNamespace = Split(myClassName, ".")(0)
            End If
        End If

        Try
            For Each resName As String In assembly.GetManifestResourceNames()

                ' Both sides are lowercased for the comparison, so only the returned Substring
                ' carries the manifest's own case.
                If resName.ToLower.Equals(String.Format("{0}.{1}", assemblyNamespace, fileName).ToLower) Then
                    '
                    ' Return name minus the Namespace prefix
                    '
                    Return resName.Substring(assemblyNamespace.Length + 1)
                    '
                End If
            Next
            ' fall back to looking for a resource that ends with the fileName irrespective of which class started the compile
            For Each resName As String In assembly.GetManifestResourceNames()
                ' The suffix test is not anchored on a dot, so "index.html" also matches
                ' "MyApp.html.myindex.html". The Substring assumes the matched name starts with
                ' the prefix plus a dot; a name shorter than that makes Substring throw, and the
                ' Catch then returns fileName.
                If resName.ToLower.EndsWith(fileName.ToLower) Then
                    ' Return name minus the Namespace prefix
                    Return resName.Substring(assemblyNamespace.Length + 1)
                End If
            Next
        Catch ex As Exception
            ' Any failure while searching returns the name exactly as it was passed in.
            Return fileName
        End Try
        '
        Return fileName
    End Function

    Public Shared Function getBaseNameFromURL(url As String) As String
        '
        If ((url.Length > 0) _
                    AndAlso Not (url.Contains("/"))) Then
            '
            Return stripQueryStringFromURL(url)
            '
        ElseIf ((url.Length > 0) _
                    AndAlso url.Contains("/")) Then
            '
            Dim names As String() = url.Split("/"c)
            ' For a URL ending in "/", the last element of the split is "", so "" is returned.
            Return stripQueryStringFromURL(names(UBound(names)))
            '
        End If
        '
        Return ""
        '
    End Function
    '
    Public Shared Function stripQueryStringFromURL(url As String) As String
        '
        If (url.Contains("?")) Then
            '
            Return url.Split("?"c)(0)
            '
        Else
            '
            Return url
            '
        End If
        '
    End Function
    '
    Public Shared Function cacheBust(html As String) As String
        '
        Dim doc As New HtmlAgilityPack.HtmlDocument
        doc.LoadHtml(html)
        '
        ' add cachebust
        ' if A tag has href attribute and uses app:// or exe:// scheme, add a ticks cachebust
        '
        Dim links As HtmlAgilityPack.HtmlNodeCollection = doc.DocumentNode.SelectNodes("//a")
        ' SelectNodes returns Nothing when the page has no anchors. In that case the input string
        ' is returned exactly as given, without being re-serialized by the parser.
        If Not links Is Nothing Then
            For Each link As HtmlAgilityPack.HtmlNode In links
                Dim href As String = link.GetAttributeValue("href", "")
                If href.Contains("app://") OrElse href.Contains("exe://") Then
                    '
                    ' add a tick count query parameter so the url is always different
                    ' and the browser won't cache it
                    '
                    Const CC_PARAM_NAME As String = "cachebust"
                    ' TickCount counts milliseconds since system start and wraps to negative
                    ' numbers after about 24.9 days, so the value can carry a minus sign. Links
                    ' changed in one call normally share the same value.
                    Dim curTicks As Int32 = Environment.TickCount
                    '
                    If href.Contains("?") Then
                        '
                        href = String.Format("{0}&{1}={2}", href, CC_PARAM_NAME, curTicks)
                        '
                    Else
                        '
                        href = String.Format("{0}?{1}={2}", href, CC_PARAM_NAME, curTicks)
                        '
                    End If
                    '
                    link.SetAttributeValue("href", href)
                    '
                End If
                '
                html = doc.DocumentNode.OuterHtml
            Next
        End If
        ' When anchors exist, this is the document as re-serialized after the last anchor. Any
        ' normalization the parser applies to the markup therefore shows up even if no href
        ' changed.
        Return html

    End Function
    '
    Public Shared Function readTextResource(ByVal scheme As String, ByVal fullyQualifiedURL As String, Optional ByVal queryString As String = "") As String
        '
        Dim resName As String = getResourceNameFromURL(fullyQualifiedURL, queryString)
        Dim Contents As String = ""
        '
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly)
        Dim names() As String = Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames()
        Dim theName As String = properName
        If Not resourceExists(theName) Then
            Return ""
        End If
        '
        Try
            '
            If theName.Length > 0 Then
                ' The stream is decoded as UTF-8, and both the stream and the reader are disposed
                ' once the text has been read.
                Using stream As Stream = getResourceStreamEXE(theName)
                    Using reader As New IO.StreamReader(stream, Encoding.UTF8)
                        Contents = reader.ReadToEnd
                    End Using
                End Using
            Else
                MsgBox(String.Format("C- unable to read resource: {0}.  Make sure it is set as an embedded resource in your project.", resName))
            End If
        Catch ex As Exception
            MsgBox(String.Format("D- unable to read resource: {0}: {1}", resName, ex.Message))
        End Try
        '
        Return Contents
        '
    End Function
    ''' <summary>
    ''' Reads an entry-assembly text resource by file name. The prefix passed for case correction is
    ''' the executing assembly's name, but when the entry assembly has an entry point,
    ''' GetProperFileNameCaseInAssembly replaces it with the entry type's root namespace. There is
    ''' no existence check here. A missing resource makes getResourceStreamEXE return Nothing, the
    ''' StreamReader constructor throws, and the user sees the "F-" message box while "" is
    ''' returned.
    ''' </summary>
    Public Shared Function readTextResourceSimple(resName As String) As String
        Dim Contents As String = ""
        '
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetExecutingAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly)
        Dim names() As String = Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames()
        Dim theName As String = properName
        Try
            '
            If theName.Length > 0 Then
                Using stream As Stream = getResourceStreamEXE(theName)
                    Using reader As New IO.StreamReader(stream, Encoding.UTF8)
                        Contents = reader.ReadToEnd
                    End Using
                End Using
            Else
                MsgBox(String.Format("E- unable to read resource: {0}.  Make sure it is set as an embedded resource in your project.", resName))
            End If
        Catch ex As Exception
            MsgBox(String.Format("F- unable to read resource: {0}: {1}", resName, ex.Message))
        End Try
        '
        Return Contents
    End Function
    ''' <summary>
    ''' Reads a text resource from a given assembly. By default the name is case-corrected, and the
    ''' full manifest name is the first one ending with "." plus that name. With
    ''' useAbsoluteNamePassedIn, resName is taken verbatim as the full manifest name. Example for a
    ''' library "Lib" holding "Lib.web.site.css": "site.css" finds no exact "lib.site.css", the
    ''' suffix search returns "web.site.css", and the manifest search then picks "Lib.web.site.css".
    ''' No match shows the "G-" message and returns "".
    ''' </summary>
    Public Shared Function readTextResourceSimple(asm As Reflection.Assembly, resName As String, Optional useAbsoluteNamePassedIn As Boolean = False) As String
        '
        Dim Contents As String = ""
        '
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, asm.GetName.Name, asm)
        If useAbsoluteNamePassedIn Then
            properName = resName
        End If
        Dim names() As String = asm.GetManifestResourceNames()
        ' The corrected name has lost its prefix: the manifest name is the one that ends with it.
        Dim theName As String = If(useAbsoluteNamePassedIn, properName, If(names.FirstOrDefault(Function(n) n.EndsWith($".{properName}")), ""))
        '
        Try
            If theName.Length > 0 Then
                Using stream As Stream = asm.GetManifestResourceStream(theName)
                    Using reader As New IO.StreamReader(stream, Encoding.UTF8)
                        Contents = reader.ReadToEnd
                    End Using
                End Using
            Else
                MsgBox(String.Format("G- unable to read resource: {0}.  Make sure it is set as an embedded resource in your project.", resName))
            End If
        Catch ex As Exception
            MsgBox(String.Format("H- unable to read resource: {0}: {1}", resName, ex.Message))
        End Try
        '
        Return Contents
        '
    End Function
    ''' <summary>
    ''' Reads a text resource from the executing assembly through _textResourceCache. When useCache
    ''' is False, the cache is neither read nor written. The key is the case-corrected name, so two
    ''' spellings differing in case share one entry only when the correction finds the resource.
    ''' </summary>
    Friend Shared Function readLocalTextResource(resName As String, Optional useCache As Boolean = True) As String
        '
        Dim Contents As String = ""
        '
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetExecutingAssembly().GetName().Name, Reflection.Assembly.GetExecutingAssembly)
        Dim names() As String = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
        Dim theName As String = properName
        '
        If useCache Then
            ' The check here and the TryAdd below are separate steps, so two threads can both miss
            ' and both read. TryAdd keeps the first value and drops the other.
            If _textResourceCache.ContainsKey(theName) Then
                Return _textResourceCache.Item(theName)
            End If
        End If

        Try
            '
            If theName.Length > 0 Then
                ' getResourceStreamDLL tries the exact executing-assembly name first and only then
                ' searches the entry assembly.
                Using stream As Stream = getResourceStreamDLL(theName)
                    Using reader As New IO.StreamReader(stream, Encoding.UTF8)
                        Contents = reader.ReadToEnd
                    End Using
                End Using
            Else
                MsgBox(String.Format("I- unable to read resource: {0}.  Make sure it is set as an embedded resource in your project.", resName))
            End If
        Catch ex As Exception
            MsgBox(String.Format("J- unable to read resource: {0}: {1}", resName, ex.Message))
        End Try
        '
        If useCache Then
            If Not _textResourceCache.ContainsKey(theName) Then
                _textResourceCache.TryAdd(theName, Contents)
            End If
        End If

        Return Contents
        '
    End Function

    ''' <summary>
    ''' Reads an entry-assembly text resource by bare name, with the same case correction and stream
    ''' lookup as the URL overload but without its existence check. Failures surface as the "A-" or
    ''' "B-" message boxes and return "".
    ''' </summary>
    Public Shared Function readTextResource(resName As String) As String
        Dim Contents As String = ""
        '
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly)
        Dim names() As String = Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames()
        Dim theName As String = properName
        Try
            '
            If theName.Length > 0 Then
                Using stream As Stream = getResourceStreamEXE(theName)
                    Using reader As New IO.StreamReader(stream, Encoding.UTF8)
                        Contents = reader.ReadToEnd
                    End Using
                End Using
            Else
                MsgBox(String.Format("A- unable to read resource: {0}.  Make sure it is set as an embedded resource in your project.", resName))
            End If
        Catch ex As Exception
            MsgBox(String.Format("B- unable to read resource: {0}: {1}", resName, ex.Message))
        End Try
        '
        Return Contents
        '
    End Function


    ''' <summary>
    ''' Checks whether any entry-assembly resource name ends with "." plus the case-corrected name.
    ''' The leading dot means "a.js" matches "MyApp.html.a.js" but not "MyApp.html.ba.js". The end
    ''' test itself is case-sensitive, which is why the corrected name is used.
    ''' </summary>
    Public Shared Function textResourceExists(ByVal resName As String) As Boolean
        '
        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly)
        Dim theName As String = properName

        Dim names() As String = Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames()
        If (Not names Is Nothing) Then
            For Each s In names
                If s.EndsWith(String.Format(".{0}", properName)) Then
                    Return True
                End If
            Next
        End If
        Return False
        '
    End Function

    ''' <summary>
    ''' Opens an entry-assembly resource stream or returns Nothing; the caller owns the stream and
    ''' must dispose it. Any "&lt;AssemblyName&gt;." inside resname is removed first, so a full name
    ''' and a bare name both work. Then "&lt;AssemblyName&gt;.&lt;resname&gt;" is tried exactly, and
    ''' failing that, the first manifest name ending with "." plus the case-corrected name is
    ''' opened.
    ''' </summary>
    Public Shared Function getResourceStreamEXE(resname As String) As System.IO.Stream
        If resname.Contains(Reflection.Assembly.GetEntryAssembly().GetName().Name & ".") Then
            resname = resname.Replace(Reflection.Assembly.GetEntryAssembly().GetName().Name & ".", "")
        End If

        ' This exact lookup works only when the manifest prefix equals the assembly name.
        ' Resources whose prefix is a different root namespace are reached by the loop below.
        Dim returnVal As IO.Stream = Reflection.Assembly.GetEntryAssembly().GetManifestResourceStream(String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly().GetName().Name, resname))
        If returnVal Is Nothing Then
            Dim nameNoPrefix As String = GetProperFileNameCaseInAssembly(resname, System.Reflection.Assembly.GetEntryAssembly.GetName.Name, Reflection.Assembly.GetEntryAssembly)
            For Each item In Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames
                If item.EndsWith(String.Format(".{0}", nameNoPrefix)) Then
                    returnVal = Reflection.Assembly.GetEntryAssembly().GetManifestResourceStream(item)
                    Exit For
                End If
            Next
        End If
        Return returnVal

    End Function

    ''' <summary>
    ''' Tries the executing assembly's "&lt;AssemblyName&gt;.&lt;resname&gt;" first. The fallback
    ''' searches the entry assembly, not the executing one. Its loop runs to the end, so when
    ''' several names end with the corrected name, the last one is the stream returned.
    ''' </summary>
    Public Shared Function getResourceStreamDLL(resname As String) As System.IO.Stream
        '
        Dim returnVal As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(String.Format("{0}.{1}", Reflection.Assembly.GetExecutingAssembly().GetName().Name, resname))
        If returnVal Is Nothing Then
            Dim nameNoPrefix As String = GetProperFileNameCaseInAssembly(resname, System.Reflection.Assembly.GetEntryAssembly.GetName.Name, Reflection.Assembly.GetEntryAssembly)
            For Each item In Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames
                If item.EndsWith(String.Format(".{0}", nameNoPrefix)) Then
                    returnVal = Reflection.Assembly.GetEntryAssembly().GetManifestResourceStream(item)
                End If
            Next
        End If
        Return returnVal
        '
    End Function

    ''' <summary>
    ''' Same suffix test as textResourceExists: True when any entry-assembly resource name ends with
    ''' "." plus the case-corrected name.
    ''' </summary>
    Public Shared Function resourceExists(resName As String) As Boolean

        Dim properName As String = GetProperFileNameCaseInAssembly(resName, Reflection.Assembly.GetEntryAssembly().GetName().Name, Reflection.Assembly.GetEntryAssembly)

        Dim names() As String = Reflection.Assembly.GetEntryAssembly().GetManifestResourceNames()
        If (Not names Is Nothing) Then
            For Each s In names
                If s.EndsWith(String.Format(".{0}", properName)) Then
                    Return True
                End If
            Next
        End If
        Return False

    End Function
    '
    ''' <summary>
    ''' Optional queryString, will change queryString passed into the @fullyQualifiedFileName if the fULLY_Qualified file name contains one
    ''' </summary>
    ''' <param name="scheme"></param>
    ''' <param name="fullyQualifiedURL"></param>
    ''' <param name="appDir"></param>
    ''' <param name="queryString"></param>
    ''' <param name="fullyQualifiedFileName"></param>
    ''' <returns></returns>
    Public Shared Function readTextResourceFromDisk(ByVal scheme As String, ByVal fullyQualifiedURL As String, ByVal appDir As String, Optional ByVal queryString As String = "", Optional ByRef fullyQualifiedFileName As String = "") As String
        '
        Dim resName As String = getFileNameFromURL(scheme, fullyQualifiedURL, appDir, queryString)
        ' The resolved path, or "" when the file is missing or lies outside appDir, is reported
        ' through the ByRef fullyQualifiedFileName. Unlike readResourceFromDiskAsString, any
        ' extension is read as text.
        fullyQualifiedFileName = resName
        '
        If resName.Length > 0 Then
            Return My.Computer.FileSystem.ReadAllText(resName)
        Else
            Return ""
        End If
        '
    End Function
    '
    Public Shared Function applicationDataURLToDiskFile(url As String) As String
        Return url.Replace("applicationdata://", g_WebUI.AppData_root_dir & "\").Replace("/", "\")
    End Function
    '
    Public Shared Function extractBinaryResource(asm As ResourceAssembly, resName As String, outputFile As String, Optional ByRef extractedFreshFile As Boolean = True) As Boolean
        '
        Dim fi As System.IO.FileInfo = Nothing
        ' Writes a resource to outputFile unless a file of exactly the same byte length is already
        ' there. Equal length is taken as already extracted, so a changed resource of the same
        ' size is not rewritten. extractedFreshFile reports whether a write happened. Any
        ' exception, including the BinaryReader constructor rejecting the Nothing stream of a
        ' missing resource, returns False.
        Dim existingLen As Long = 0
        Dim assemblyObj As System.Reflection.Assembly
        '
        If (asm = ResourceAssembly.ra_Executing) Then
            assemblyObj = System.Reflection.Assembly.GetExecutingAssembly()
        Else
            assemblyObj = System.Reflection.Assembly.GetEntryAssembly()
        End If
        '
        Try
            '
            fi = New IO.FileInfo(outputFile)
            ' The target directory is created first, so the FileStream can open a path in a folder
            ' that does not exist yet.
            If (Not (My.Computer.FileSystem.DirectoryExists(fi.DirectoryName))) Then
                My.Computer.FileSystem.CreateDirectory(fi.DirectoryName)
            End If
            '
            If (fi.Exists) Then
                existingLen = fi.Length
            End If
            '
            Using innerStream As Stream = assemblyObj.GetManifestResourceStream(assemblyObj.GetName().Name & "." & resName)
                Using brFile As New IO.BinaryReader(innerStream)
                    ' This array is replaced by ReadBytes' result on the next line, so its
                    ' declared size has no effect.
                    Dim fileBytes(CInt(innerStream.Length)) As Byte 'Insurance
                    fileBytes = brFile.ReadBytes(CInt(innerStream.Length))
                    ' Example: a 10,240-byte resource with an existing 10,240-byte file returns
                    ' True with extractedFreshFile False and no write, while an existing
                    ' 10,000-byte file is overwritten.
                    If (fileBytes.Length = existingLen) Then
                        extractedFreshFile = False
                        Return True
                    Else
                        extractedFreshFile = True
                        ' FileMode.Create truncates an existing file before the new bytes go in.
                        Using fsFile As New IO.FileStream(outputFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Write)
                            Using writer As New IO.BinaryWriter(fsFile)
                                writer.Write(fileBytes)
                            End Using
                        End Using
                    End If
                End Using
            End Using
            '
            Return True
        Catch e As System.Exception
            Return (False)
        End Try
    End Function
    '
    ''' <summary>
    ''' Gets an embedded text file resource.  
    ''' </summary>
    ''' <param name="resName"></param>
    ''' <param name="outputFile"></param>
    ''' <param name="extractedFreshFile"></param>
    ''' <returns></returns>
    Public Shared Function extractLocalTextResource(resName As String, outputFile As String, Optional ByRef extractedFreshFile As Boolean = True) As Boolean
        '
        Dim fi As System.IO.FileInfo = Nothing
        ' Always overwrites outputFile with the executing assembly's resource text, read through
        ' readLocalTextResource, so a cached copy is written if one exists. There is no Try, so
        ' file errors propagate to the caller; otherwise the result is True.
        Dim existingLen As Long = 0
        Dim assemblyObj As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' 
        fi = New IO.FileInfo(outputFile)
        ' Creating the folder first lets WriteAllText write into a directory that does not yet
        ' exist.
        If (Not (My.Computer.FileSystem.DirectoryExists(fi.DirectoryName))) Then
            My.Computer.FileSystem.CreateDirectory(fi.DirectoryName)
        End If
        '
        If (fi.Exists) Then
            existingLen = fi.Length
        End If
        '
        Dim content As String = readLocalTextResource(resName)
        '
        My.Computer.FileSystem.WriteAllText(outputFile, content, False)
        '
        Return True
    End Function

    ''' <summary>
    ''' Works like extractLocalTextResource. The text comes from readLocalTextResource, that is from
    ''' the executing assembly's resources and _textResourceCache, and outputFile is always
    ''' overwritten.
    ''' </summary>
    Public Shared Function extractTextResource(resName As String, outputFile As String, Optional ByRef extractedFreshFile As Boolean = True) As Boolean
        '
        Dim fi As System.IO.FileInfo = Nothing
        Dim existingLen As Long = 0
        Dim assemblyObj As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
        ' 
        fi = New IO.FileInfo(outputFile)
        If (Not (My.Computer.FileSystem.DirectoryExists(fi.DirectoryName))) Then
            My.Computer.FileSystem.CreateDirectory(fi.DirectoryName)
        End If
        '
        If (fi.Exists) Then
            existingLen = fi.Length
        End If
        '
        Dim content As String = readLocalTextResource(resName)
        '
        My.Computer.FileSystem.WriteAllText(outputFile, content, False)
        '
        Return True
        '
    End Function
    ''' <summary>
    ''' Returns the contents of a VB or C# include or modal tag from the project.  If not found, you get "".
    ''' </summary>
    ''' <param name="sourceVBCSName">the file name per the html part of the resource, ie. WebUIPageTools.vb or whatever the file name is</param>
    ''' <returns></returns>
    Public Shared Function readTextResourceFromDiskVBCS(sourceVBCSName As String) As String
        '
        Dim resName As String = ""
        '
        If My.Computer.FileSystem.FileExists(Path.Combine(g_WebUI.AppDir, String.Format("html\include\{0}", sourceVBCSName))) Then
            ' The first existing file wins, in the order html\include, html\includes, html under
            ' AppDir; if none exists, the result is "". Example: "clock.js" checks
            ' AppDir\html\include\clock.js first.
            resName = Path.Combine(g_WebUI.AppDir, String.Format("html\include\{0}", sourceVBCSName))
        ElseIf My.Computer.FileSystem.FileExists(Path.Combine(g_WebUI.AppDir, String.Format("html\includes\{0}", sourceVBCSName))) Then
            resName = Path.Combine(g_WebUI.AppDir, String.Format("html\includes\{0}", sourceVBCSName))
        ElseIf My.Computer.FileSystem.FileExists(Path.Combine(g_WebUI.AppDir, String.Format("html\{0}", sourceVBCSName))) Then
            resName = Path.Combine(g_WebUI.AppDir, String.Format("html\{0}", sourceVBCSName))
        End If
        '
        If (resName.Length > 0) Then
            Return My.Computer.FileSystem.ReadAllText(resName)
        End If
        '
        Return ""
        '
    End Function



    ''' <summary>
    ''' Encodes the string as UTF-8 without a byte-order mark. Nothing is treated as "" and yields
    ''' an empty stream.
    ''' </summary>
    Public Shared Function convertStringToStream(s As String) As MemoryStream
        '
        Dim stream As New MemoryStream(Text.Encoding.UTF8.GetBytes(If(s, "")))
        stream.Position = 0
        '
        Return stream
        '
    End Function
    '
    Public Shared Function handleIncludeTags(html As String) As String
        '
        Dim headerScript As String = String.Format("<script>{0}</script>", readLocalTextResource("includeScriptWrapper.js"))
        ' Both templates carry the //USER_CODE marker that is later replaced with an include's JS.
        ' contentScript is a bare script tag used for .vb/.cs includes. headerScript wraps the
        ' includeScriptWrapper.js text, which must itself contain the marker for HTML includes to
        ' receive their code.
        Dim contentScript As String = "<script>//USER_CODE</script>"
        '
        Dim doc As New HtmlAgilityPack.HtmlDocument
        ' Fills each <include src=...> and <include:name> element with the body of its HTML file.
        ' When a class named after the include exists in the entry assembly, it creates and
        ' registers a handler object, and it appends the include's JS in a script tag. With no
        ' include elements the input is returned as given; otherwise the re-serialized document is
        ' returned with template tags turned into div.
        doc.LoadHtml(html)
        '
        ' collect the <include> tags and the custom <include:name> tags
        '
        Dim includes As HtmlAgilityPack.HtmlNodeCollection = doc.DocumentNode.SelectNodes("//include")
        ' local-name() keeps the colon, so a tag such as <include:settings> is found here, and its
        ' Name later splits into "include" and "settings".
        Dim customIncludes As HtmlAgilityPack.HtmlNodeCollection = doc.DocumentNode.SelectNodes("//*[starts-with(local-name(), 'include:')]")
        ' When both kinds exist, the custom tags are appended to the plain include collection;
        ' when only custom tags exist, they are used alone.
        If (Not includes Is Nothing AndAlso Not customIncludes Is Nothing) Then
            For Each n As HtmlAgilityPack.HtmlNode In customIncludes
                includes.Add(n)
            Next
        ElseIf (includes Is Nothing AndAlso Not customIncludes Is Nothing) Then
            includes = customIncludes
        ElseIf (Not includes Is Nothing) Then
        End If
        '
        If (Not includes Is Nothing) Then
            '
            Dim dicAlreadyDone As New Concurrent.ConcurrentDictionary(Of String, Boolean)
            ' 
            '   if any legacy includes may have already been loaded to this page
            '   we need to account for that
            '
            For Each include As HtmlAgilityPack.HtmlNode In includes
                '
                Dim key As String = ""
                If (include.GetAttributeValue("key", "").Length > 0) Then
                    key = include.GetAttributeValue("key", "")
                Else
                    key = include.GetAttributeValue("src", "")
                End If
                dicAlreadyDone.TryAdd(key, True)
                '
            Next
        End If
        '
        '
        If (Not includes Is Nothing) Then
            '
            For Each include As HtmlAgilityPack.HtmlNode In includes
                '
                Dim includeURL As String = ""
                Dim key As String = ""
                Dim isModal As Boolean = False
                '
                '
                '
                If (include.GetAttributeValue("src", "").Length > 0) Then
                    '
                    includeURL = include.GetAttributeValue("src", "")
                    ' The modal attribute is read as a Boolean and is False when absent. An
                    ' include can also become modal below, when its HTML holds an <eui-modal>.
                    isModal = include.GetAttributeValue("modal", False)
                    '
                    ' read the included file in
                    ' if its an vb or cs control, it doesn't come
                    ' with any pageContentString which is html.  All we are after is the JS and CSS
                    ' html is loaded on-demmand by calling it's render method
                    '
                    If ((Not (includeURL.ToLower.EndsWith(".vb"))) AndAlso (Not (includeURL.ToLower.EndsWith(".cs")))) Then
                        '
                        ' .html file
                        '
                        Dim pageContentString As String = ""

                        '
                        ' USE HTML
                        '
                        If (g_WebUI.ReadResourcesFromDisk) Then
                            ' From disk the URL maps to a path under AppDir; from resources only
                            ' its last segment is used as the resource name.
                            pageContentString = readTextResourceFromDisk("app", includeURL, g_WebUI.AppDir)
                        Else
                            pageContentString = readTextResource("app", includeURL, "")
                        End If
                        '
                        Dim includedContentDoc As New HtmlAgilityPack.HtmlDocument
                        includedContentDoc.LoadHtml(pageContentString)
                        '
                        '
                        If (Not (isModal)) Then
                            ' If the included HTML contains an <eui-modal>, the first one receives
                            ' the include's src and the include is treated as modal, which later
                            ' keeps its script from being appended.
                            Dim modals As HtmlAgilityPack.HtmlNodeCollection = includedContentDoc.DocumentNode.SelectNodes("//eui-modal")
                            If (Not modals Is Nothing AndAlso modals.Count > 0) Then
                                modals(0).SetAttributeValue("src", include.GetAttributeValue("src", ""))
                                isModal = True
                            End If
                        End If
                        '
                        include.SetAttributeValue("data-embedded", "1")
                        '
                        If (Val(include.GetAttributeValue("data-strip-head", "1")) <> 0) Then
                            '
                            ' strip the head node
                            '
                            Dim h As HtmlAgilityPack.HtmlNode = includedContentDoc.DocumentNode.SelectSingleNode("//head")
                            ' data-strip-head defaults to "1". Any value Val reads as nonzero
                            ' strips the included <head>, so "0" or a non-numeric value such as
                            ' "no" keeps it.
                            If (Not h Is Nothing) Then
                                h.Remove()
                            End If
                            '
                        End If
                        '
                        '
                        pageContentString = includedContentDoc.DocumentNode.OuterHtml
                        '
                        '
                        If (debuggerAttached()) Then
                            ' Only under a debugger is the included content re-parsed, to warn
                            ' that <include> elements inside an included file are not expanded.
                            ' The collection walked here was taken from the page before any
                            ' content was inserted.
                            Dim debugDoc As New HtmlAgilityPack.HtmlDocument
                            debugDoc.LoadHtml(pageContentString)
                            Dim nestedIncludes As HtmlAgilityPack.HtmlNodeCollection = debugDoc.DocumentNode.SelectNodes("//include")
                            If (Not nestedIncludes Is Nothing AndAlso nestedIncludes.Count > 0) Then
                                MsgBox("Warning, nested <include> tags detected.  jalsaRix does not support <include> tag nesting at this time.", MsgBoxStyle.Exclamation)
                            End If
                        End If
                        ' If assigning InnerHtml throws, the include shows the exception message
                        ' in red instead of the content.
                        Try
                            include.InnerHtml = String.Format("{0}", pageContentString)
                        Catch ex As Exception
                            include.InnerHtml = String.Format("<span style='color:red'>{0}</span>", ex.Message)
                        End Try
                        '
                    End If

                ElseIf (include.Name.Contains("include:")) Then
                    '
                    ' custom include not linked to an HTML file - so we adjust by setting the @src attrirbute of the include tag
                    ' also load the html from the specified file
                    '
                    Dim bits() As String = include.Name.Split(":"c)
                    Dim modalId As String = bits(1)
                    include.SetAttributeValue("data-embedded", "1")
                    includeURL = String.Format("app://html/includes/{0}.html", bits(1))
                    include.SetAttributeValue("src", includeURL)
                    '
                    Dim htmlModal As String = ""

                    '
                    ' USE HTML
                    '
                    If (g_WebUI.ReadResourcesFromDisk) Then
                        htmlModal = readTextResourceFromDisk("app", includeURL, g_WebUI.AppDir)
                    Else
                        htmlModal = readTextResource("app", includeURL, "")
                    End If


                    Dim tempDoc As New HtmlAgilityPack.HtmlDocument
                    tempDoc.LoadHtml(htmlModal)
                    '
                    Dim head As HtmlAgilityPack.HtmlNode = tempDoc.DocumentNode.SelectSingleNode("//head")
                    If (Not head Is Nothing) Then
                        head.Remove()
                    End If
                    '
                    htmlModal = tempDoc.DocumentNode.OuterHtml
                    '
                    Try
                        include.InnerHtml = String.Format("{0}", htmlModal)
                    Catch ex As Exception
                        include.InnerHtml = String.Format("<span style='color:red'>{0}</span>", ex.Message)
                    End Try
                    '
                    g_WebUI.VB.Debug_Print("")
                    '
                End If
                '
                ' add the script tags if supported
                '
                Dim className As String = ""
                className = getTypeNameFromURL(includeURL)
                '
                If (include.GetAttributeValue("key", "").Length > 0) Then
                    ' The key is the key attribute when present, else the include URL. It
                    ' identifies the handler in g_WebUI._dicIncludeHandlers, and an include whose
                    ' key is already registered gets its HTML but no new handler and no script.
                    key = include.GetAttributeValue("key", "")
                Else
                    key = includeURL
                End If
                '
                If (Not g_WebUI._dicIncludeHandlers.ContainsKey(key)) Then
                    '
                    ' make sure the class is around or warn - remember, its a complete production time error when this occurs - can never actually occur at runtime
                    '
                    If ((includeURL.ToLower.EndsWith(".vb") OrElse includeURL.ToLower.EndsWith(".cs"))) Then
                        '
                        If (Not (classExistsInAssembly(className))) Then
                            ' warning
                            MsgBox(String.Format("Error embedding <include>. {0} was not found in your project.  Please make sure you have a public class named {1} that implements IPageIncludeHandler", includeURL, className), MsgBoxStyle.Exclamation)
                        End If
                    End If
                    '
                    If (classExistsInAssembly(className)) Then
                        '
                        ' create the instance of the include
                        '
                        Dim ipi As Object = createInstanceByName(className)
                        '
                        ' if its derived from BaseIncludeHandler, then pass the include tag's attributes in as args
                        '
                        If ((TypeOf ipi Is IPageIncludeHandler)) Then
                            '
                            If (TypeOf ipi Is BaseIncludeHandler) Then
                                ' Runs only when the created object is a BaseIncludeHandler.
                                ' Attributes other than those listed go into its args, with
                                ' numbers stored as Double via Val: <include src="..." count="5"
                                ' title="Hi"> gives count = 5.0 and title = "Hi". An existing arg
                                ' of the same name is replaced.
                                For Each a As HtmlAgilityPack.HtmlAttribute In include.GetAttributes()
                                    Select Case a.Name.ToLower
                                        Case "data-strip-head"
                                            ' skip
                                        Case "data-embedded"
                                            ' skip
                                        Case "src"
                                            ' skip
                                        Case "key"
                                            ' skip
                                        Case "href"
                                            ' skip
                                        Case "style"
                                            ' skip
                                        Case "class"
                                            ' skip
                                        Case Else
                                            '
                                            Dim bih As BaseIncludeHandler = DirectCast(ipi, BaseIncludeHandler)
                                            '
                                            If (bih.args.ContainsKey(a.Name)) Then
                                                bih.args.Remove(a.Name)
                                            End If
                                            '
                                            If (IsNumeric(a.Value)) Then
                                                bih.args.Add(a.Name, Val(a.Value))
                                            Else
                                                bih.args.Add(a.Name, a.Value)
                                            End If
                                            '
                                    End Select
                                Next
                            End If
                            '
                            If (g_WebUI._dicIncludeHandlers.ContainsKey(key)) Then
                                Continue For
                            End If
                            '
                            g_WebUI._dicIncludeHandlers.TryAdd(key, ipi)
                            ' Only objects implementing IPageIncludeHandler reach this
                            ' registration. The key's query, if any, is parsed and passed with the
                            ' new handler to fireOnLoadStartForInclude. A key without a query, or
                            ' one ending in .vb or .cs, passes Nothing.
                            Dim qs As String = getQueryStringFromURL(key)
                            Dim qColl As System.Collections.Specialized.NameValueCollection = Nothing
                            If qs.Length > 0 Then
                                qColl = System.Web.HttpUtility.ParseQueryString(qs)
                            End If
                            g_WebUI.fireOnLoadStartForInclude(ipi, qColl)
                            '
                        End If
                    End If
                    '
                    '
                    Dim includeScript As String = ""
                    ' isVBOrCS picks the script source and the wrapper. HTML includes load the .js
                    ' beside the .html and get headerScript with _args and _thisInclude. .vb/.cs
                    ' includes load "<className>.js" and get the bare contentScript tag.
                    Dim isVBOrCS As Boolean = False
                    '
                    If (Not (includeURL.ToLower.EndsWith(".vb"))) AndAlso (Not (includeURL.ToLower.EndsWith(".cs"))) Then
                        '
                        isVBOrCS = False
                        '
                        ' get the .js
                        '

                        If (g_WebUI.ReadResourcesFromDisk) Then
                            ' On disk the whole URL is lowercased before ".html" becomes ".js".
                            ' From resources the case is kept, and only the last segment is used
                            ' as the name.
                            includeScript = readTextResourceFromDisk("app", includeURL.ToLower.Replace(".html", ".js"), g_WebUI.AppDir)
                        Else
                            includeScript = readTextResource("app", includeURL.Replace(".html", ".js"))
                        End If


                    Else
                        '
                        ' its a VB or C# file, we include the JS and CSS only here and deal with the html later
                        '
                        isVBOrCS = True
                        '
                        Dim scriptURL As String = includeURL
                        ' The .vb or .cs extension becomes .js. From resources, the script is read
                        ' only when "<className>.js" exists, so a handler class without JS ends up
                        ' with an empty script.
                        scriptURL = scriptURL.Replace(".vb", ".js")
                        scriptURL = scriptURL.Replace(".cs", ".js")
                        If (g_WebUI.ReadResourcesFromDisk) Then
                            includeScript = readTextResourceFromDiskVBCS(scriptURL)
                        Else
                            If (textResourceExists(String.Format("{0}.js", className))) Then
                                includeScript = readTextResource("app", String.Format("{0}.js", className))
                            End If
                        End If
                    End If
                    '
                    '
                    Dim body As HtmlAgilityPack.HtmlNode = doc.DocumentNode.SelectSingleNode("//body")
                    Dim prefix As String = ""
                    '
                    '
                    Dim queryParams As New System.Collections.Specialized.NameValueCollection
                    '
                    If (key.Contains("?")) Then
                        '
                        Dim queryString As String = getQueryStringFromURL(key)
                        '
                        If queryString.Length > 0 Then
                            queryParams = System.Web.HttpUtility.ParseQueryString(queryString)
                        End If
                        '
                        Dim args As New Dictionary(Of String, Object)
                        For Each s As String In queryParams.AllKeys
                            If args.ContainsKey(s) Then args.Remove(s)
                            If IsNumeric(queryParams(s)) Then
                                args.Add(s, Val(queryParams(s)))
                            Else
                                args.Add(s, queryParams(s))
                            End If
                        Next
                        Dim queryStringAsJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(args)

                        ' Backslashes are doubled before single quotes are escaped, so the JSON
                        ' survives inside a single-quoted JS string literal and JSON.parse
                        ' receives the original text.
                        prefix = String.Format("let _args = JSON.parse('{0}');", queryStringAsJson.Replace("\", "\\").Replace("'", "\'"))
                        '
                    Else
                        ' Without a query in the key, _args is an empty object, so an HTML
                        ' include's JS can read _args either way.
                        prefix = "let _args = {};"
                    End If

                    '
                    ' put the include script into the head script if its not a VB or C# file
                    '
                    If Not (isVBOrCS) Then
                        ' _thisInclude is set to the key, escaped the same way as the JSON, and
                        ' placed ahead of the include's own code inside the wrapper.
                        includeScript = String.Format("{0} let _thisInclude = '{1}';{2}", prefix, key.Replace("\", "\\").Replace("'", "\'"), includeScript)
                        includeScript = headerScript.Replace("//USER_CODE", includeScript)
                    Else
                        includeScript = contentScript.Replace("//USER_CODE", String.Format("{0}", includeScript))
                    End If

                    '
                    ' append the script to the include's inner html
                    '
                    If Not isModal AndAlso includeScript.ToLower <> "<script></script>" Then
                        ' Modal includes never get the script appended. The "<script></script>"
                        ' test skips the empty bare tag produced by a .vb/.cs include that has no
                        ' JS.
                        include.InnerHtml = String.Format("{0}{1}", include.InnerHtml, includeScript)
                    End If
                End If

            Next

            ' The replacements run on the whole serialized page as plain text. So <template>
            ' elements become <div>, and any lowercase "ipagemodal=" text, in markup or in script,
            ' is written as "IPageModal=".
            Return doc.DocumentNode.OuterHtml.Replace("<template>", "<div>").Replace("</template>", "</div>").Replace("<template ", "<div ").Replace("ipagemodal=", "IPageModal=")
        End If
        '
        Return html
        '
    End Function
    ''' <summary>
    ''' Creates the type through Activator with its parameterless constructor. Returns Nothing when
    ''' the map from initTypesDic has no entry for the normalized name.
    ''' </summary>
    Private Shared Function createInstanceByName(typeName As String) As Object
        '
        Dim Types As Dictionary(Of String, Type)
        Types = initTypesDic(typeName)
        '
        ' create instance of the type
        '
        If (Types.ContainsKey(typeName)) Then
            Return Activator.CreateInstance(Types.Item(typeName))
        End If
        '
        Return Nothing
        '
    End Function

    ''' <summary>
    ''' Same normalization and lookup as createInstanceByName, without creating anything. className
    ''' is passed by value, so the caller's string is not changed by initTypesDic.
    ''' </summary>
    Private Shared Function classExistsInAssembly(typeName As String) As Boolean
        '
        Dim Types As Dictionary(Of String, Type)
        Types = initTypesDic(typeName)
        '
        ' check for the type
        '
        If (Types.ContainsKey(typeName)) Then
            Return True
        End If
        '
        Return False
        '
    End Function

    ''' <summary>
    ''' Normalizes typeName, through ByRef, to lower-case "&lt;assemblyname&gt;.&lt;name&gt;". It
    ''' then builds a fresh map of every type in the entry assembly keyed the same way, by
    ''' reflection on each call. Keys use the simple type name, so namespaces are ignored and only
    ''' the first type with a given simple name is kept. Example: "Clock" becomes "myapp.clock" and
    ''' matches a type MyApp.Widgets.Clock.
    ''' </summary>
    Private Shared Function initTypesDic(ByRef typeName As String) As Dictionary(Of String, Type)
        '
        If Not (typeName.Contains(".")) Then
            ' A name that already contains a dot is only lowercased, so it matches only when its
            ' first part is the entry assembly's name and the rest is a single simple type name.
            typeName = String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly().GetName().Name.ToLower, typeName).ToLower
        Else
            typeName = typeName.ToLower
        End If
        '
        Dim Types As New Dictionary(Of String, Type)
        For Each t As Type In Reflection.Assembly.GetEntryAssembly().GetTypes()
            ' The check and the Add both lowercase the whole string, so they compare the same key.
            If Not (Types.ContainsKey(String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly().GetName().Name, t.Name).ToLower)) Then
                Types.Add(String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly().GetName().Name.ToLower, t.Name).ToLower, t)
            End If
        Next
        Return Types
    End Function

    Public Shared Function getTypeNameFromURL(url As String) As String
        '
        If (url.Contains("/")) Then
            '
            Dim names() As String = url.Split("/"c)
            Dim rawName As String = names(UBound(names))
            If (rawName.Contains("?")) Then
                rawName = rawName.Split("?"c)(0)
            End If
            '
            Return rawName.ToLower.Replace(".html", "").ToLower.Replace(".vb", "").ToLower.Replace(".cs", "")
            '
        Else
            '
            Return url.ToLower.Replace(".html", "").ToLower.Replace(".vb", "").ToLower.Replace(".cs", "")
            '
        End If
        '
    End Function
    '
    Public Shared Function handleDefaultScriptTag(url As String, html As String) As String
        '
        ' if we have a file that matches the name of the html file, then add as <script> tag to head
        ' html files are always co-located with their default javascript file in class folders.  if you don't want a default javascript file, just delete the default .js
        ' some js is headScript - it manipualtes things that only need to happen one time per page.  These js are attached in regular <script> tags
        ' other js are contentScript - they are nested js grabbed from <include> tags or from <modals>.  These js are attached on-demand via creating a script element and append the code.
        '
        ' Script tags with SRC attributes are detected and assumed to attach headScript, Script tags w/o SRC are treated as contentScript
        ' vb and c# files are handled elsewhere since they get compiled on the fly
        '
        ' determine the relative path back to head
        '
        Dim relURL As String = url.ToLower.Replace("clr://html/", "")
        Dim relPath As String = ""
        If (relURL.Contains("/")) Then
            Dim items() As String = relURL.Split("/"c)
            For i As Integer = 0 To UBound(items) - 1
                relPath &= String.Format("{0}/", items(i))
            Next
        Else
            relPath = ""
        End If
        '
        ' Determine the proper associated js required for this url
        ' -AND-
        ' determine the associated js script name (in lower case)
        '
        Dim associatedJSScriptName As String = getBaseNameFromURL(url).ToLower.Replace(".html", ".js")
        Dim associatedJSXScriptName As Boolean = False
        If Not (textResourceExists(associatedJSScriptName)) Then
            associatedJSScriptName = getBaseNameFromURL(url).ToLower.Replace(".html", ".jsx")
            associatedJSXScriptName = True
        End If
        '
        ' Determine if the host html page already has a SCRIPT tag with the same name as our associated .js or .jsx file
        '
        Dim hasScriptTagForDefaultJS As Boolean = False
        '
        ' Check to see if the associatedJSScriptName resource is embedded in assembly
        Dim isResourceInAssembly As Boolean = textResourceExists(associatedJSScriptName)


        '
        If ((associatedJSScriptName.Length > 0) And (html.Length > 0)) AndAlso (isResourceInAssembly <> False) Then
            '
            ' we have a js script and we have html to add it too
            ' if the html already references the js script, then assume its a manually written module
            '
            Dim doc As New HtmlAgilityPack.HtmlDocument()
            ' Reached only when the associated script is an embedded resource and the HTML is not
            ' empty. The page is parsed so its script tags, head and body can be inspected and
            ' changed.
            doc.LoadHtml(html)
            '
            ' Find the script
            '
            Dim scripts As HtmlAgilityPack.HtmlNodeCollection = doc.DocumentNode.SelectNodes("//script")
            ' Existing script tags are checked only for .js. For .jsx, a script tag is always
            ' added.
            If Not associatedJSXScriptName AndAlso Not scripts Is Nothing Then
                ' Detect whether or not the host html page already has a SCRIPT tag with SRC matching our associated JS file
                For Each scriptTag As HtmlAgilityPack.HtmlNode In scripts
                    If (scriptTag.GetAttributeValue("src", "").Length > 0) Then
                        ' Example: <script src="js/users.js?v=2"> reduces to "users.js", which
                        ' matches, so nothing is injected.
                        If (getBaseNameFromURL((scriptTag.GetAttributeValue("src", ""))).ToLower.ToLower = associatedJSScriptName) Then
                            hasScriptTagForDefaultJS = True
                            Exit For
                        End If
                    End If
                Next
            End If
            '
            Dim useModuleScripts As Boolean = False
            '       
            If Not (hasScriptTagForDefaultJS) AndAlso textResourceExists(associatedJSScriptName) Then
                ' If the content includes import {} or export {} then mark as module
                Dim js As String = readTextResource(associatedJSScriptName)
                ' Module mode is detected only from the literal texts "import {" and "export {".
                ' Forms like "import x from" or "export default" load as text/javascript.
                If (js.Contains("import {")) Then
                    useModuleScripts = True
                ElseIf (js.Contains("export {")) Then
                    useModuleScripts = True
                End If

                ' if the user didn't already link their associated js script in their HTML - then add it here for them in the head
                Dim headObj As HtmlAgilityPack.HtmlNode = doc.DocumentNode.SelectSingleNode("//head")
                '
                '
                '
                If (debuggerAttached() = False) Then
                    If associatedJSXScriptName Then
                        headObj.InnerHtml = String.Format("{0}<script type='text/babel' src='app://html/{1}{2}'></script>", headObj.InnerHtml, relPath, associatedJSScriptName)
                    Else
                        headObj.InnerHtml = String.Format("{0}<script {1}  src='app://html/{2}{3}'></script>", headObj.InnerHtml, If(useModuleScripts, "type='module'", "type='text/javascript'"), relPath, associatedJSScriptName)
                    End If
                Else
                    ' disable all caching of .js
                    associatedJSScriptName &= String.Format("?x={0}", Guid.NewGuid.ToString())
                    '
                    If associatedJSXScriptName Then
                        ' Under a debugger the src gains "?x=<new GUID>", so each page load
                        ' requests the script under a new URL.
                        headObj.InnerHtml = String.Format("{0}<script type='text/babel' src='app://html/{1}{2}'></script>", headObj.InnerHtml, relPath, associatedJSScriptName)
                    Else
                        headObj.InnerHtml = String.Format("{0}<script {1} src='app://html/{2}{3}'></script>", headObj.InnerHtml, If(useModuleScripts, "type='module'", "type='text/javascript'"), relPath, associatedJSScriptName)
                    End If

                End If
                Return doc.DocumentNode.OuterHtml
            Else


                ' Add our own script that runs at the end of the page indicating we are done with js -
                ' this causes the library calls to come in, so we set the next post library task
                Dim bodyObj As HtmlAgilityPack.HtmlNode =
                    doc.DocumentNode.SelectSingleNode("//body")
                '
                ' If we plan to use useEmbeddedLibrariesAndCSS, then dont display it on startup but only after library load time
                '
                If (g_WebUI._useEmbeddedLibrariesAndCSS) Then
                    ' This branch is reached when the page already links its script. Only then,
                    ' and only with _useEmbeddedLibrariesAndCSS set, is a small body script
                    ' appended that defines the pageContentComplete callback.
                    bodyObj.InnerHtml = String.Format("{0}<script>_e.pageContentComplete = () => {{_e.hidePleaseWait()}}</script>", bodyObj.InnerHtml)
                End If
                '
                Return doc.DocumentNode.OuterHtml
            End If
        End If
        '
        Return html
        '
    End Function
    '
    Public Shared Function handleCacheBust(html As String) As String
        ' Under a debugger, every "|~CACHE_BUST~|" becomes the current TickCount; otherwise only
        ' the exact text "?x=|~CACHE_BUST~|" is removed. Example: "a.js?x=|~CACHE_BUST~|" becomes
        ' "a.js?x=51234" when debugging and "a.js" in a release run. A token without "?x=" in
        ' front of it stays in place in a release run.
        If (debuggerAttached()) Then
            If (html.Contains("|~CACHE_BUST~|")) Then
                Dim curTicks As Int32 = Environment.TickCount
                html = html.Replace("|~CACHE_BUST~|", curTicks.ToString)
                Return html
            End If
            Return html
        Else
            If (html.Contains("?x=|~CACHE_BUST~|")) Then
                html = html.Replace("?x=|~CACHE_BUST~|", "")
            End If
            Return html
        End If
    End Function

    Public Shared Function getQueryStringFromURL(url As String) As String
        '
        ' If VB or C# (dot net compile) then ignore querystring
        '
        If url.ToLower.EndsWith(".vb") OrElse url.ToLower.EndsWith(".cs") Then
            Return ""
        End If

        '
        url = If(url, "")
        If (url.Length > 0) Then
            Dim uri As New Uri(New Uri("app://html/"), url)
            Return uri.Query
        End If
        '
        Return ""
        '
    End Function
    '
    Public Shared Function getParamFromNameValueCollection(c As Collections.Specialized.NameValueCollection, key As String, Optional defaultRetVal As Object = Nothing) As Object
        ' Enumerable.Contains on AllKeys compares case-sensitively, so "ID" is not found for a key
        ' stored as "id", even where the collection's own indexer would ignore case. A missing key
        ' returns defaultRetVal.
        If c.AllKeys.Contains(key) Then
            Return c(key)
        End If
        Return defaultRetVal
    End Function

    ''' <summary>
    ''' True only while a debugger is attached and simulateRunningAsEXE is False.
    ''' </summary>
    Public Shared Function debuggerAttached() As Boolean
        If (System.Diagnostics.Debugger.IsAttached) Then
            If simulateRunningAsEXE Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the zip resource from the executing assembly to targetPath\zipName, unpacks it over
    ''' targetPath only when extractBinaryResource actually wrote it, and then deletes the zip
    ''' unless deleteZip is False. Because extractBinaryResource skips the write when a file of
    ''' equal length exists, keeping the zip makes later calls skip unpacking. Deleting it means
    ''' every later call writes and unpacks again.
    ''' </summary>
    Friend Shared Function extractEmbedded_AU_ZipResource(zipName As String, targetPath As String, Optional deleteZip As Boolean = True) As Boolean
        '
        Dim myPath As String = My.Application.Info.DirectoryPath
        Dim zipPath As String = Path.Combine(targetPath, zipName)

        '
        Try
            ' update the embedded AU_Core zip file
            Dim didExtract As Boolean = True
            ' didExtract is set through the ByRef argument, and it becomes False when an
            ' equal-length zip was already present.
            extractBinaryResource(ResourceAssembly.ra_Executing, zipName, zipPath, didExtract)
            '
            If (didExtract) Then
                '
                ' unzip it into our desired directory - overwriting
                Dim cc As New MiscUtils.Compression()
                ' The archive is unpacked over targetPath with overwriting. The progress callback
                ' is ignored; a failed unpacking returns False and keeps the zip.
                If Not cc.extractZipFile(zipPath, targetPath, Sub(pct As Integer)
                                                       End Sub, True) Then Return False
            End If


        Catch ex As Exception
            Return False
        End Try
        '
        If (deleteZip) Then
            ' A failed delete is ignored, and the method still returns True.
            Try
                My.Computer.FileSystem.DeleteFile(zipPath)
            Catch ex As Exception
            End Try
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes contents as text into g_WebUI.AppData_temp_dir, replacing any file of that name, and
    ''' returns the full path, or "" if anything fails.
    ''' </summary>
    Public Shared Function WriteTempTextFile(filename As String, contents As String) As String

        Try
            Dim fullyQualifiedFilename As String = Path.Combine(g_WebUI.AppData_temp_dir, filename)
            My.Computer.FileSystem.WriteAllText(fullyQualifiedFilename, contents, False)
            Return fullyQualifiedFilename
        Catch ex As Exception
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Byte counterpart of WriteTempTextFile: same folder and the same overwrite rule, with "" on
    ''' any failure.
    ''' </summary>
    Public Shared Function WriteTempBinaryFile(filename As String, contents() As Byte) As String

        Try
            Dim fullyQualifiedFilename As String = Path.Combine(g_WebUI.AppData_temp_dir, filename)
            My.Computer.FileSystem.WriteAllBytes(fullyQualifiedFilename, contents, False)
            Return fullyQualifiedFilename
        Catch ex As Exception
        End Try
        Return ""

    End Function

End Class
