''' <summary>
''' Serves files from the entry assembly's embedded resources. When ReadResourcesFromDisk is on and
''' the file that the URL maps to exists on disk, the disk copy is used instead, so local edits take
''' effect without rebuilding. Nothing is cached, so each request reads again. The MIME type comes
''' from the text after the name's last dot. The request is cancelled when neither source yields a
''' stream.
''' </summary>
Public Class SchemeEXE
	Inherits CefSharp.ResourceHandler

	Public Sub New()
		MyBase.New("text/html", Nothing)
	End Sub

	Public Overrides Function ProcessRequestAsync(request As CefSharp.IRequest, callback As CefSharp.ICallback) As CefSharp.CefReturnValue

		Dim url As String = request.Url

		Dim query_string As String = ""
		Dim exe_name As String = Utils.getResourceNameFromURL(url, query_string)
		Dim asm_page As String = Utils.GetProperFileNameCaseInAssembly(exe_name, Reflection.Assembly.GetEntryAssembly.GetName().Name, Reflection.Assembly.GetEntryAssembly())

		' For a name without a dot, the whole name becomes the extension.
		Dim last_part As Integer = UBound(exe_name.Split("."))
		Dim last_part_ext As String = exe_name.Split(".")(last_part)

		Using (callback)
			Dim memoryStream As IO.Stream = Nothing

			Dim filePath As String = Utils.getFileNameFromURL("exe", request.Url)

			If g_WebUI.ReadResourcesFromDisk AndAlso My.Computer.FileSystem.FileExists(filePath) Then
				memoryStream = Utils.readResourceFromDiskAbsolutePath(filePath)
			Else
				memoryStream = Utils.getResourceStreamEXE(exe_name)
			End If

			If memoryStream IsNot Nothing Then

				[Stream] = memoryStream
				[Stream].Position = 0

				MimeType = CefSharp.Cef.GetMimeType(last_part_ext)
				ResponseLength = [Stream].Length
				StatusCode = 200
				[Stream] = memoryStream
				callback.Continue()
				Return CefSharp.CefReturnValue.Continue
			End If
			callback.Cancel()
			Return CefSharp.CefReturnValue.Cancel
		End Using

	End Function
End Class
