Imports System.Diagnostics

''' <summary>
''' Apps with settings of their own, each in a child process of the test program (the engine is one
''' per process): a test starts one with ChildApp.Start(mode) and reads what it printed.
''' </summary>
Public NotInheritable Class ChildApp
    ''' <summary>In the child: the app for the mode.</summary>
    Public Shared Sub Run(mode As String, args As String())
        Dim settings As New EUIAppSettings With {.appName = "JalsaRix Child " & mode, .startPage = "start.html", .supressAUStartUpLogo = True}
        Select Case mode
            Case "ScrSteam" ' args: app id [subscribed]; prints whether Steam is used unless the check ends the app
                settings.steamAppId = CUInt(args(0))
                Steamworks.SteamApps.SubscribedForTest = args.Contains("subscribed")
                Dim steamForm As New EUIAppForm(settings)
                Console.WriteLine($"UsingSteam {steamForm.WebUI.UsingSteam} SteamAppValid {steamForm.WebUI.SteamAppValid}")
                Return
            Case "WinPlace", "WinNoScale", "WinTiny"
                WinTests.Child(mode, settings, args)
            Case "Nav"
                NavChildApp.Setup(settings, args)
            Case "JsQueue", "JsDevTools"
                JsTests.Child(mode, settings)
            Case Else
                Throw New ArgumentException($"no child app {mode}")
        End Select
        Dim form As New EUIAppForm(settings)
        form.Run()
    End Sub

    ''' <summary>
    ''' In the test: starts the child app and returns its process (stdout redirected). Each mode has a
    ''' HOME of its own under the test run's, so its settings stay apart from the test app's and
    ''' from other modes', and carry over between its runs.
    ''' </summary>
    Public Shared Function Start(mode As String, ParamArray args As String()) As Process
        Return StartIn(IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "child-" & mode), "mono", $"{Arguments(mode)} {String.Join(" ", args)}")
    End Function

    ''' <summary>The arguments that start this program as the child app of the mode.</summary>
    Public Shared Function Arguments(mode As String) As String
        Return $"""{GetType(ChildApp).Assembly.Location}"" --app {mode}"
    End Function

    ''' <summary>In the test: starts a program (stdout redirected) with HOME at home, made if missing.</summary>
    Public Shared Function StartIn(home As String, command As String, arguments As String) As Process
        Dim info As New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("HOME") = IO.Directory.CreateDirectory(home).FullName
        info.EnvironmentVariables.Remove("XDG_DATA_HOME")
        Return Process.Start(info)
    End Function

    ''' <summary>In the test: runs the child app to its end and returns what it printed.</summary>
    Public Shared Function Output(mode As String, ParamArray args As String()) As String
        Using child = Start(mode, args)
            Return Output(child)
        End Using
    End Function

    ''' <summary>What a started program printed, once it ended (killed after 90 s).</summary>
    Public Shared Function Output(child As Process) As String
        Dim text = child.StandardOutput.ReadToEndAsync()
        If Not child.WaitForExit(90000) Then child.Kill()
        Return text.Result
    End Function
End Class
