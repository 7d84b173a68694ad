Public Class SchemeDLL
	Inherits CefSharp.ResourceHandler

	''' <summary>
	''' Shared by every handler instance and keyed by the full request URL, so URLs differing only
	''' in query text get separate entries. Binary entries keep the stream object itself, and each
	''' response gets its own copy of it.
	''' </summary>
	Shared _resourceCache As New Dictionary(Of String, IO.Stream)()
	''' <summary>
	''' Text entries keep the string after macro replacement, and each hit builds a fresh stream
	''' from it.
	''' </summary>
	Shared _resourceCacheString As New Dictionary(Of String, String)()

	Public Sub New()
		MyBase.New("text/html", Nothing)
	End Sub

	Public Overrides Function ProcessRequestAsync(request As CefSharp.IRequest, callback As CefSharp.ICallback) As CefSharp.CefReturnValue

		Dim url As String = request.Url

		Dim query_string As String = ""
		Dim dll_name As String = Utils.getResourceNameFromURL(url, query_string)
		Dim asm_page As String = Utils.GetProperFileNameCaseInAssembly(dll_name, Reflection.Assembly.GetExecutingAssembly.GetName().Name, Reflection.Assembly.GetExecutingAssembly())

		' The extension is the text after the last dot, e.g. "app.min.js" gives "js"; a name with
		' no dot yields the whole name.
		Dim last_part As Integer = UBound(dll_name.Split("."))
		Dim last_part_ext As String = dll_name.Split(".")(last_part)

		Dim html As String = ""

		Dim memoryStream As IO.Stream = Nothing

		' Stays False here, so every resource loaded below is cached.
		Dim devel_mode As Boolean = False

		Using (callback)
			'If the resource stream is in the cache, read from the cache instead of from file

			If _resourceCache.ContainsKey(request.Url) Then
				memoryStream = _resourceCache(request.Url) ' Nothing for a file the library lacks
			ElseIf _resourceCacheString.ContainsKey(request.Url) Then
				memoryStream = Utils.convertStringToStream(_resourceCacheString(request.Url))
			Else

				'If this is a binary resource, load it as a stream
				If Utils.isBinaryMimeType(request.Url) Then
					memoryStream = Utils.getResourceStreamDLL(asm_page)
					If devel_mode = False Then
						If Not _resourceCache.ContainsKey(request.Url) Then
							_resourceCache.Add(request.Url, memoryStream)
						End If
					End If
				End If
				'Text resources are read, get their macros replaced and are cached as strings
				If Not Utils.isBinaryMimeType(request.Url) Then
					html = Utils.readLocalTextResource(asm_page, True)
					html = SchemeCLR.doMacroReplacements(html)
					memoryStream = Utils.convertStringToStream(html)
					If devel_mode = False Then
						If Not _resourceCacheString.ContainsKey(request.Url) Then
							_resourceCacheString.Add(request.Url, html)
						End If
					End If
				End If

			End If

			' A copy, so overlapping requests for one URL don't move each other's read position.
			If memoryStream IsNot Nothing AndAlso _resourceCache.ContainsKey(request.Url) Then
				Dim cached As IO.Stream = memoryStream
				SyncLock cached
					cached.Seek(0, IO.SeekOrigin.Begin)
					memoryStream = New IO.MemoryStream()
					cached.CopyTo(memoryStream)
				End SyncLock
			End If

			' These per-file replacements run after the cache step, on every response, so cached
			' copies keep their placeholders and get current runtime values each time.
			If memoryStream IsNot Nothing Then

				MimeType = CefSharp.Cef.GetMimeType(last_part_ext)
				StatusCode = 200
				If request.Url.ToLower.Contains("http://dll/au-css-vars.css") Then
					Dim thisPageHTML As String = Utils.convertStreamToString(memoryStream)

					thisPageHTML = SetCssVars(thisPageHTML)

					memoryStream = Utils.convertStringToStream(thisPageHTML)

				End If

				If request.Url.ToLower.Contains("http://dll/wait.html") OrElse request.Url.ToLower.Contains("https://dll/wait.html") Then
					Dim thisPageHTML As String = Utils.convertStreamToString(memoryStream)

					Dim widht_height_style = String.Format("width: {0}px !important; height: {1}px !important;", g_WebUI._targetFixedResolutionWidth, g_WebUI._targetFixedResolutionHeight)

					memoryStream = Utils.convertStringToStream(thisPageHTML.Replace("/*RUNTIME_WIDTH_HEIGHT*/", widht_height_style).Replace("/*RUNTIME_OPACITY*/", String.Format("opacity: {0};", g_WebUI._waitSpinnerOverlayOpacity)))

				End If

				' The wait background goes into both wait pages, and is left out when none is set.
				If request.Url.ToLower.Contains("://dll/wait.html") OrElse request.Url.ToLower.Contains("://dll/wait_noscale.html") Then
					memoryStream = Utils.convertStringToStream(Utils.convertStreamToString(memoryStream).Replace("/*RUNTIME_BG_IMAGE*/", If(g_WaitBGImageURL = "", "", $"background-image: url('{g_WaitBGImageURL}'); background-size: cover;")))
				End If

				If request.Url.ToLower.Contains("http://dll/eui.js") OrElse request.Url.ToLower.Contains("https://dll/eui.js") Then
					Dim thisPageEUIScript As String = Utils.convertStreamToString(memoryStream)

					memoryStream = Utils.convertStringToStream(thisPageEUIScript.Replace("/*INJECT*/", g_WebUI.getEuiJsInjections()))

				End If

				' Length is read only now because each replacement above swaps in a new stream.
				ResponseLength = memoryStream.Length
				[Stream] = memoryStream
				[Stream].Position = 0
				callback.Continue()
				Return CefSharp.CefReturnValue.Continue
			End If

			callback.Cancel()

			Return CefSharp.CefReturnValue.Cancel

		End Using

	End Function


	''' <summary>
	''' Fills the "nan" CSS variable placeholders, e.g. a width of 1280 gives "--au-rez-width:
	''' 1280px;". With auto scaling on, the header height is left as "nan".
	''' </summary>
	Private Function SetCssVars(thisPageHTML As String) As String

		Dim contains = thisPageHTML.Contains("--au-rez-width: nan;")
		thisPageHTML = thisPageHTML.Replace("--au-rez-width: nan;", $"--au-rez-width: {g_WebUI._targetFixedResolutionWidth}px;")
		thisPageHTML = thisPageHTML.Replace("--au-rez-height: nan;", $"--au-rez-height: {g_WebUI._targetFixedResolutionHeight}px;")
		If Not g_WebUI._autoScaleUI Then

			thisPageHTML = thisPageHTML.Replace("--au-nc-height: nan;", $"--au-nc-height: {g_WebUI.HEADER_HEIGHT}px;")

		End If

		Return thisPageHTML

	End Function
End Class
