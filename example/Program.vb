''' <summary>
''' Builds settings with an app name and start page, then runs the form.
''' </summary>
Module Program
    Sub Main()
        Dim settings As New EUIAppSettings With {.appName = "JalsaRix Example", .startPage = "index.html"}
        Dim form As New EUIAppForm(settings)
        form.Run()
    End Sub
End Module
