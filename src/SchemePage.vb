Imports System.IO

Imports CefSharp
Imports CefSharp.ResourceHandler
Imports Newtonsoft.Json


''' <summary>
''' Responds to page requests by invoking a method through the UI proxy.
''' </summary>
Public Class SchemePage
    Inherits ResourceHandler


    Private ReadOnly _webUI As WebUI = Nothing


    ''' <summary>
    ''' Shape of the JSON POST body: method names the proxy call and json carries its argument text
    ''' unchanged.
    ''' </summary>
    Private Class CallPageArgs
        Public method As String = ""
        Public json As String = ""
    End Class
    Public Sub New(ByVal webUI As WebUI)


        MyBase.New("text/html")
        _webUI = webUI
    End Sub
    Public Overrides Function ProcessRequestAsync(request As IRequest, callback As ICallback) As CefReturnValue

        ' The Using block disposes the callback on return, after Continue or Cancel.
        Using (callback)

            Dim responseStream As Stream = Nothing

            Dim requestArgs As CallPageArgs = Nothing

            If request.PostData IsNot Nothing Then

                ' Only the first post-data element is read as the body.
                requestArgs = JsonConvert.DeserializeObject(Of CallPageArgs)(CefSharp.PostDataExtensions.GetBody(request.PostData.Elements(0)))

            End If
            ' Without a body, method and json stay "", and the proxy is called with empty strings.
            If requestArgs Is Nothing Then requestArgs = New CallPageArgs ' a request without a body names no method

            Dim result As Object = Nothing

            result = ModGlobals.g_WebUI.Proxy.invoke(requestArgs.method, requestArgs.json, True)

            Dim responseBody As String = ""

            If result IsNot Nothing Then
                responseBody = JsonConvert.SerializeObject(result)
            End If

            ' The body actually sent is the string form of result, which replaces the serialized
            ' text above. A Nothing result becomes "" and is answered with "{}".
            responseBody = CStr(result & "")


            If responseBody.Length > 0 Then
                responseStream = Utils.convertStringToStream(responseBody)
            Else : responseStream = Utils.convertStringToStream("{}")
            End If


            If responseStream IsNot Nothing Then
                Me.Stream = responseStream
                ' The position is rewound so CEF reads from the start, and the length gives the
                ' response size.
                Me.Stream.Position = 0
                Me.ResponseLength = Me.Stream.Length
                Me.MimeType = "application/json"
                Me.StatusCode = 200
                Me.Stream = responseStream
                callback.Continue()
                Return CefReturnValue.Continue
            End If

            callback.Cancel()
            Return CefReturnValue.Cancel

        End Using

    End Function
End Class
