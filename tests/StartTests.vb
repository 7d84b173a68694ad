Imports CefSharp.WinForms

<Collection("app")>
Public Class StartTests
    <Fact>
    Public Sub TheStartPageIsServedAndItsHandlerRunsInOrder()
        TestApp.Form()
        Dim steps = TestApp.StartCalls.Where(Function(c) c.StartsWith("Start.")).ToArray()
        Assert.Equal({"Start.OnLoadStart", "Start.JavaScriptContextCreated", "Start.OnLoadEnd"}, steps)
        ' A handler added once the form is created hears that its web UI is ready.
        Assert.Equal({"WebUI_Initialized True"}, TestApp.StartCalls.Where(Function(c) c.StartsWith("WebUI_Initialized")))
        Dim document = TestApp.StartDocument
        Assert.Contains("Start page of the tests", document)
        Assert.Contains("data-content-id", document)
    End Sub
End Class
