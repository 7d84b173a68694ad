''' <summary>
''' The app's own master.html, inject_head.html, app.js, master.js, app.css, semantic_overrides.css
''' and default_theme.css: the app tests/overrides (built with the tests) brings them all and prints
''' its start page as composed.
''' </summary>
Public Class OverrideTests
    <Fact>
    Public Sub TheAppsOwnMasterHeadScriptsAndStylesReplaceTheLibrarys()
        Dim dir As New IO.DirectoryInfo(AppContext.BaseDirectory) ' tests/bin/<configuration>/net48
        Dim exe = IO.Path.Combine(dir.Parent.Parent.Parent.FullName, "overrides", "bin", dir.Parent.Name, dir.Name, "Overrides.exe")
        Dim doc As String
        Using app = ChildApp.StartIn(IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "child-Overrides"), "mono", $"""{exe}""")
            doc = ChildApp.Output(app)
        End Using
        Dim at = Function(marker As String) doc.IndexOf(marker)
        ' the app's master, not the library's; the page in its content zone
        Assert.True(at("</head>") < at("id=""ov-master""") AndAlso at("id=""ov-master""") < at("OV-PAGE") AndAlso at("mnuMainContainer") < 0, doc)
        ' the app's inject_head.html after the library's, then its scripts and styles in order
        Dim order = {"http://dll/eui.js", "OV-INJECT-HEAD", "OV-APP-JS", "OV-MASTER-JS", "OV-SEMANTIC-CSS", "OV-APP-CSS", "OV-THEME-CSS", "</head>"}.Select(at).ToArray()
        Assert.True(order(0) > 0 AndAlso order.SequenceEqual(order.OrderBy(Function(i) i)), String.Join(" ", order))
        ' none of the library's master.js, semantic_overrides.css, app.css, default_theme.css
        For Each libraryMarker In {"document.title", ".ui.page.dimmer", "overflow-x: hidden", "#24292e"}
            Assert.True(at(libraryMarker) < 0, libraryMarker)
        Next
    End Sub
End Class
