Imports CefSharp.WinForms

<Collection("app")>
Public Class StartTests
    <Fact>
    Public Sub TheStartPageIsServedAndItsHandlerRunsInOrder()
        TestApp.Form()
        Dim steps = TestApp.StartCalls.Where(Function(c) c.StartsWith("Start.")).ToArray()
        Assert.Equal({"Start.OnLoadStart", "Start.JavaScriptContextCreated", "Start.OnLoadEnd"}, steps)
        TestApp.Navigate("start.html", "Start") ' other tests may have left it
        Dim document = TestApp.Browser().GetBrowser().MainFrame.GetSourceAsync().Result
        Assert.Contains("Start page of the tests", document)
        Assert.Contains("data-content-id", document)
    End Sub
End Class
