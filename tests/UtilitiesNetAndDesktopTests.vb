Imports System.IO
Imports System.Threading.Tasks
Imports JalsaRix.MiscUtils

Public Class UtilitiesNetTests
    <Fact>
    Public Sub FtpUploadsListsResumesAndDeletesOnALocalServer()
        Dim root = NewFolder(), local = NewFolder()
        ' pyftpdlib on fixed port 21 with write access (-w), one user and root as its home folder.
        Dim server = StartServer("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p 21 -w -u tester -P secret -d ""{root}""", 21)
        Try
            Dim ftp As New FTP("127.0.0.1", "tester", "wrong")
            ' A wrong password makes connect return False and leaves a non-empty last error.
            Assert.False(ftp.connect())
            Assert.NotEqual("", ftp.getLastError())

            ftp = New FTP("127.0.0.1", "tester", "secret")
            Assert.True(ftp.connect(), ftp.getLastError())
            Assert.True(ftp.createDir("/a/b"), ftp.getLastError())
            ' createDir made /a and /a/b in one call, so the root lists one folder.
            Assert.Equal(FTP.FTPFileTypes.type_Folder, ftp.dir("/").Single().type)
            Dim upload = Path.Combine(local, "up.txt")
            File.WriteAllText(upload, "0123456789abcdef")
            Dim progress As New List(Of String)
            Assert.True(ftp.uploadFile("/a/b/f.txt", upload, Sub(pct, speed, eta) progress.Add(pct)), ftp.getLastError())
            Assert.Equal("100.00%", progress.Last())
            Dim listed = ftp.dir("/a/b").Single()
            ' 16 is the length of "0123456789abcdef".
            Assert.Equal({"f.txt", "16"}, {listed.name, listed.size.ToString()})

            ' A local file that is already there is resumed from its length, not replaced.
            Dim download = Path.Combine(local, "down.txt")
            File.WriteAllText(download, "XXXXXXXX")
            Assert.True(ftp.downloadFile("/a/b/f.txt", download), ftp.getLastError())
            ' The 8 existing bytes are kept and the download resumes at offset 8, adding
            ' "89abcdef".
            Assert.Equal("XXXXXXXX89abcdef", File.ReadAllText(download))

            Assert.True(ftp.deleteFile("/a/b/f.txt"), ftp.getLastError())
            Assert.Empty(ftp.dir("/a/b"))
            Assert.True(ftp.uploadFile("/a/b/.hidden", upload), ftp.getLastError())
            ' /a still holds a file and /b, and deleteDir removes it all, leaving the root empty.
            Assert.True(ftp.deleteDir("/a"), ftp.getLastError())
            Assert.Empty(ftp.dir("/"))
            ftp.disconnect()
        Finally
            ' Killed in Finally so a failed assertion does not leave the server holding port 21.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub InternetDownloadsChecksAndReadsTheIPFromALocalServer()
        Dim root = NewFolder()
        File.WriteAllText(Path.Combine(root, "f.txt"), "payload")
        File.WriteAllText(Path.Combine(root, "ip"), "203.0.113.7" & vbLf)
        Dim port = FreePort()
        Dim server = StartServer("/usr/bin/python3", $"-m http.server --bind 127.0.0.1 --directory ""{root}"" {port}", port)
        Try
            Dim web As New Internet, url = $"http://127.0.0.1:{port}/"
            Dim target = Path.Combine(root, "copy.txt")
            Assert.True(web.downloadFileURL(url & "f.txt", target))
            Assert.Equal("payload", File.ReadAllText(target))
            ' A missing file gives False instead of an exception, and IsUrlValid below answers the
            ' same way.
            Assert.False(web.downloadFileURL(url & "missing.txt", Path.Combine(root, "none.txt")))
            Assert.True(web.IsUrlValid(url & "f.txt"))
            Assert.False(web.IsUrlValid(url & "missing.txt"))
            Assert.Equal("203.0.113.7", web.GetPublicInternetIP(url & "ip").ToString())
            ' Content that is not an address yields Nothing.
            Assert.Null(web.GetPublicInternetIP(url & "f.txt"))
        Finally
            server.Kill()
        End Try
    End Sub
End Class

<Collection("app")>
Public Class UtilitiesDesktopTests
    ''' <summary>No sound can play here (NAudio's WaveOut needs winmm): only what runs before it.</summary>
    <Fact>
    Public Sub AudioResolvesNamesInTheBaseFolderAndGivesNoChannelForAMissingSound()
        TestApp.Form()
        Dim folder = NewFolder()
        ' One-byte files, since only their presence is checked; names are looked up without
        ' extension, matching .wav and .mp3.
        File.WriteAllBytes(Path.Combine(folder, "both.wav"), {0})
        File.WriteAllBytes(Path.Combine(folder, "only.mp3"), {0})
        Dim sound As New Audio
        sound.setBaseAudioDir(folder)
        Assert.True(sound.AudioFileIsOnDisk("both"))
        Assert.True(sound.AudioFileIsOnDisk("only"))
        Assert.False(sound.AudioFileIsOnDisk("none"))
        ' play runs on the UI thread; a sound with no file gives channel 0.
        Assert.Equal(0, TestApp.OnUI(Function() sound.play("none")))
        Assert.False(sound.isPlaying("none"))
        ' A base folder relative to the working folder is put in front once.
        Dim relative = "ut-sounds-" & Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(relative)
        Try
            File.WriteAllBytes(Path.Combine(relative, "rel.mp3"), {0})
            sound.setBaseAudioDir(relative)
            Assert.True(sound.AudioFileIsOnDisk("rel"))
        Finally
            Directory.Delete(relative, True)
        End Try
    End Sub

    <Fact>
    Public Sub SpeechAndApiSayHandTheTextToEspeak()
        TestApp.Form()
        ' An espeak-ng first on PATH that notes the text it is given, then hands it to the real one.
        Dim bin = NewFolder()
        ' The wrapper copies its standard input to "text" beside it, passes it on with the same
        ' arguments and keeps the real exit status; the echo ends each call's text with a newline,
        ' one line per say.
        File.WriteAllText(Path.Combine(bin, "espeak-ng"), "#!/bin/sh" & vbLf & "d=$(dirname ""$0"")" & vbLf &
                          "tee -a ""$d/text"" | /usr/bin/espeak-ng ""$@""; r=$?; echo >> ""$d/text""; exit $r" & vbLf)
        Run("chmod", $"+x ""{bin}/espeak-ng""")
        Dim path0 = Environment.GetEnvironmentVariable("PATH")
        ' Put first on PATH so the wrapper is found before the real espeak-ng; restored in
        ' Finally.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & path0)
        Try
            Dim speech As New Speech
            speech.say("Spoken one", -2, False, 50)
            Call New API().say("Spoken two")
        Finally
            Environment.SetEnvironmentVariable("PATH", path0)
        End Try
        ' Both calls reached espeak-ng, in order.
        Assert.Equal({"Spoken one", "Spoken two"}, File.ReadAllLines(Path.Combine(bin, "text")))
    End Sub

    ''' <summary>Asks for a file on a worker, types the keys into the dialog with xdotool and returns the answer.</summary>
    Private Shared Function Answer(ask As Func(Of String), ParamArray keys As String()) As String
        ' Run on a worker so the dialog blocks it while this thread types into it.
        Dim asked = Task.Run(ask)
        ' --sync waits until the dialog is visible and focused before any keys are sent.
        Run("xdotool", "search --sync --onlyvisible --name ""Pick a file"" windowfocus --sync")
        For Each k In keys
            Run("xdotool", k)
        Next
        Assert.True(asked.Wait(30000), "the file dialog did not answer")
        Return asked.Result
    End Function

    ''' <summary>The window's up and a new folder holds pick.txt: its path.</summary>
    Private Shared Function PickFile(folder As String) As String
        TestApp.Form()
        File.WriteAllText(Path.Combine(folder, "pick.txt"), "x")
        Return Path.Combine(folder, "pick.txt")
    End Function

    ''' <summary>Called from a worker thread, as a page's bound calls come. xdotool types into the dialog on the display.</summary>
    <Fact>
    Public Sub PromptForFileAnswersTheTypedPathOrEmptyWhenCancelled()
        Dim folder = NewFolder(), picked = PickFile(folder), os As New OSUtils
        ' The typed path comes back as typed; Escape cancels and gives "".
        Assert.Equal(picked, Answer(Function() os.promptForFile("Pick a file", "Text", "*.txt", folder), $"type --delay 20 ""{picked}""", "key Return"))
        Assert.Equal("", Answer(Function() os.promptForFile("Pick a file", "Text", "*.txt", folder), "key Escape"))
    End Sub

    ''' <summary>Called on the UI thread, as from a handler's OnLoadEnd or a timer tick.</summary>
    <Fact>
    Public Sub PromptForFileOnTheUIThreadAnswersTheTypedPath()
        Dim folder = NewFolder(), picked = PickFile(folder), os As New OSUtils
        ' The worker hands promptForFile to the UI thread through OnUI, so the dialog opens there.
        Assert.Equal(picked, Answer(Function() TestApp.OnUI(Function() os.promptForFile("Pick a file", "Text", "*.txt", folder)), $"type --delay 20 ""{picked}""", "key Return"))
    End Sub
End Class
