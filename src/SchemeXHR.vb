' Answers AJAX calls made by page script. The body of the request's first post data element is
' parsed as JSON and used as the parameters. An action string taken from the URL is split into a
' service and method name, and the call goes first to the active handler if it implements
' IAJAXResponder, then to the WebUI's own responder if the first returned Nothing. The answer is
' serialized to JSON, and an empty result becomes a nodata marker object.
Imports System.Linq
Imports System.IO
Imports CefSharp
Imports Newtonsoft.Json

Public Class SchemeXHR
	Inherits CefSharp.ResourceHandler

	Private _webUI As WebUI = Nothing

	Public Sub New(webUI As WebUI)
		MyBase.New("text/html", Nothing)
		Me._webUI = webUI
	End Sub

	Public Overrides Function ProcessRequestAsync(request As CefSharp.IRequest, callback As CefSharp.ICallback) As CefSharp.CefReturnValue

		Using (callback)

			Dim result As Stream = Nothing

			' Without any responder the request is cancelled rather than answered with an empty
			' object.
			If _webUI._AJAXResponder IsNot Nothing OrElse (g_WebUI.ActiveHandler IsNot Nothing AndAlso TypeOf (g_WebUI.ActiveHandler) Is IAJAXResponder) Then
				Dim params As Object = Nothing

				If request.PostData IsNot Nothing Then

					' Only the first element is read, so a body split across several elements is
					' cut short.
					Dim body As String = CefSharp.PostDataExtensions.GetBody(request.PostData.Elements(0), Nothing)
					params = JsonConvert.DeserializeObject(body)
				End If

				Dim action As String = ""
				If request.Url.ToLower.Contains("http://ajax/") Then
					action = request.Url.ToLower.Replace("http://ajax/", "")
				ElseIf request.Url.ToLower.Contains("http://xhr/") Then
					action = request.Url.ToLower.Replace("http://xhr/", "")
				ElseIf request.Url.ToLower.StartsWith("ajax://") Then
					action = request.Url.ToLower.Replace("ajax://", "")
				End If

				Dim response_data As Object = Nothing
				Dim service_name As String = ""
				Dim method_name As String = ""
				g_WebUI.AjaxUtils.getAPIInfo(action, service_name, method_name)

				If g_WebUI.ActiveHandler IsNot Nothing AndAlso TypeOf (g_WebUI.ActiveHandler) Is IAJAXResponder Then
					response_data = CType(g_WebUI.ActiveHandler, IAJAXResponder).handleAJAX(_webUI, service_name, method_name, action, params)
				End If

				If response_data Is Nothing AndAlso _webUI._AJAXResponder IsNot Nothing Then
					response_data = _webUI._AJAXResponder.handleAJAX(_webUI, service_name, method_name, action, params)
				End If

				Dim responseString = ""
				If response_data IsNot Nothing Then
					responseString = JsonConvert.SerializeObject(response_data)
				End If
				' An empty serialization sends {"nodata": true} so that script always receives
				' parseable JSON.
				If responseString.Length > 0 Then
					result = Utils.convertStringToStream(responseString)
				Else
					result = Utils.convertStringToStream("{""nodata"": true}")
				End If
			Else
				result = Nothing
			End If

			If result IsNot Nothing Then
				[Stream] = result
				[Stream].Position = 0
				ResponseLength = [Stream].Length
				MimeType = "application/json"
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
