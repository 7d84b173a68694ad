' An app that brings its own master.html, inject_head.html, app.js, master.js, app.css,
' semantic_overrides.css and default_theme.css (OverrideTests runs it): it prints the start page as
' composed and closes.
Module Program
    Sub Main()
        Dim form As New EUIAppForm(New EUIAppSettings With {.appName = "JalsaRix Overrides", .startPage = "start.html", .supressAUStartUpLogo = True})
        form.Run()
    End Sub
End Module

Public Class Start
    Inherits BasePageHandler

    Public Overrides Sub OnLoadEnd(webui As WebUI, queryStringParams As Specialized.NameValueCollection)
        Dim form = webui.HostForm
        form.BeginInvoke(Sub()
                             Console.WriteLine(form.Controls.OfType(Of CefSharp.WinForms.ChromiumWebBrowser)().First().GetBrowser().MainFrame.GetSourceAsync().Result)
                             form.Close()
                         End Sub)
    End Sub
End Class
