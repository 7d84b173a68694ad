' Serves dynamic content by asking page code to produce it for the resource name and query
' parameters taken from the URL. The active handler is asked first, and the master page handler
' only if the active one is missing or declines. The first handler that reports the request as
' handled supplies ret_obj. A stream is sent as is, and any other value as its string text. The
' response's MIME type comes from the resource's extension, and the request is cancelled when
' nothing usable is produced.
Imports System.Collections.Generic
Imports System.IO
Imports CefSharp
Imports System.Web

Public Class SchemeDYN
	Inherits CefSharp.ResourceHandler

	Private _webUI As WebUI = Nothing

	Public Sub New(webUI As WebUI)
		MyBase.New("text/html", Nothing)
		Me._webUI = webUI
	End Sub

	Public Overrides Function ProcessRequestAsync(request As CefSharp.IRequest, callback As CefSharp.ICallback) As CefSharp.CefReturnValue

		Dim query_string As String = ""
		Dim resource_name As String = Utils.getResourceNameFromURL(request.Url, query_string)
		Dim parms As New Dictionary(Of String, Object)
		' Query parameters are parsed only when the URL has a query string; otherwise handlers
		' get an empty dictionary.
		If query_string.Length > 0 Then
			parms = Utils.dictionaryFromURL(request.Url)
		End If

		' Path.GetExtension keeps the leading dot, so "data.json" gives ".json".
		Dim last_part_ext As String = Path.GetExtension(resource_name)

		Using (callback)

			Dim lv_handled As Boolean = False
			Dim result As Stream = Nothing
			Dim ret_obj As Object = Nothing
			If Me._webUI.ActiveHandler IsNot Nothing Then
				lv_handled = Me._webUI.ActiveHandler.OnDYNURLRequest(resource_name, parms, ret_obj)
			End If

			If Not lv_handled AndAlso Me._webUI.masterPageHandler IsNot Nothing Then
				lv_handled = Me._webUI.masterPageHandler.OnDYNURLRequest(resource_name, parms, ret_obj)
			End If

			If Not lv_handled Then

				result = Nothing
			Else

				' A handled request whose value is Nothing or has empty text still ends in
				' cancellation.
				If ret_obj IsNot Nothing AndAlso (TypeOf ret_obj Is Stream OrElse ret_obj.ToString() <> "") Then
					If Not (TypeOf ret_obj Is Stream) Then

						result = Utils.convertStringToStream(ret_obj.ToString())

					Else

						result = CType(ret_obj, Stream)

					End If
				Else
					result = Nothing
				End If
			End If

			If result IsNot Nothing Then

				[Stream] = result
				' Rewinds the stream so the response starts at its first byte, even if the handler
				' left the position at the end after writing.
				[Stream].Position = 0
				ResponseLength = [Stream].Length
				MimeType = CefSharp.Cef.GetMimeType(last_part_ext)
				StatusCode = 200
				[Stream] = result
				callback.Continue()

				Return CefSharp.CefReturnValue.Continue

			End If

			callback.Cancel()

			Return CefSharp.CefReturnValue.Cancel

		End Using

	End Function

End Class
