Imports System.IO
Imports JalsaRix.MiscUtils

''' <summary>
''' In the "app" collection because these tests use the shared window's WebUI.
''' </summary>
<Collection("app")>
Public Class UtilitiesAppTests
    <Fact>
    Public Sub CompressionZipsFoldersAndSingleFilesWithProgressWhileTheUIIsDisabled()
        Dim zipper = TestApp.WebUI.Compression
        Dim dir = NewFolder(), src = Path.Combine(dir, "src"), out = Path.Combine(dir, "out")
        Directory.CreateDirectory(src)
        File.WriteAllText(Path.Combine(src, "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(src, "b.txt"), "beta")
        Dim one = Path.Combine(dir, "one.zip"), both = Path.Combine(dir, "both.zip")
        Assert.Equal(one, zipper.CreateZipFile(Path.Combine(src, "a.txt"), one, Compression.FileCompressionLevel.level_default, Nothing))
        ' Only the scripts run during the folder zip are checked below, sliced off from this
        ' count.
        Dim scriptsBefore = TestApp.Browser().ExecutedScripts.Count
        Dim steps As New List(Of Integer)
        Assert.Equal(both, zipper.CreateZipFile(src, both, Compression.FileCompressionLevel.level_best_compression, Sub(p) steps.Add(p)))
        ' Two files in src, and the callback hears exactly 50 and then 100.
        Assert.Equal({50, 100}, steps)
        Dim scripts = TestApp.Browser().ExecutedScripts.Skip(scriptsBefore).ToList()
        ' The script that disables the page must come before the one that hides the disabling div.
        Assert.True(scripts.FindIndex(Function(s) s.Contains("disabled-by-eui')")) < scripts.FindIndex(Function(s) s.Contains(".disablingDiv').hide()")))

        ' The one file lands at the top of the folder, and its extraction reports 100 again.
        steps.Clear()
        Assert.True(zipper.extractZipFile(one, out, Sub(p) steps.Add(p)))
        Assert.Equal({100}, steps)
        ' The single file's zip holds no folder, so out gets a.txt at its top level; both.zip
        ' below likewise puts b.txt straight into out.
        Assert.Equal({"a.txt"}, Directory.GetFileSystemEntries(out).Select(Function(f) Path.GetFileName(f)))
        Assert.True(zipper.extractZipFile(both, out, Nothing))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(out, "b.txt")))
        ' A missing zip gives False rather than an exception.
        Assert.False(zipper.extractZipFile(Path.Combine(dir, "missing.zip"), out, Nothing))
    End Sub

    <Fact>
    Public Sub ZippedStringsComeBackThroughThePageAPI()
        TestApp.Form()
        Dim api As New API
        ' Non-ASCII text checks the round trip keeps characters, and the 500 repeated x's make the
        ' packed form shorter than the text.
        Dim text = "Grüße, 世界 " & New String("x"c, 500)
        Dim packed = api.zip(text)
        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, api.gzipUnzip(packed))
        Assert.Equal("", api.gzipUnzip(""))
    End Sub

    <Fact>
    Public Sub TheEmbeddedZipsAreUnpackedAtStartUpAndTheDatabaseOneKeepsChangedFiles()
        Dim web = TestApp.WebUI
        Dim staticFile = Path.Combine(web.AppData_root_dir, "data_static", "ut.txt"), dbFile = Path.Combine(web.AppData_root_dir, "database", "ut.txt")
        Assert.Equal("data_static unpacked at start-up", File.ReadAllText(staticFile))
        Assert.Equal("database unpacked at start-up", File.ReadAllText(dbFile))
        ' The zip is not left behind after a successful start-up unpacking.
        Assert.False(File.Exists(Path.Combine(web.AppData_root_dir, "data_static", "data_static.zip")))
        File.WriteAllText(staticFile, "changed")
        File.WriteAllText(dbFile, "changed")
        ' The two calls differ only in the last argument: True puts the zip's file over the
        ' changed one, False keeps the change.
        Assert.True(web.Compression.extractEmbeddedZipResource("data_static.zip", Path.GetDirectoryName(staticFile), Nothing, True, True))
        Assert.True(web.Compression.extractEmbeddedZipResource("database.zip", Path.GetDirectoryName(dbFile), Nothing, True, False))
        Assert.Equal("data_static unpacked at start-up", File.ReadAllText(staticFile))
        Assert.Equal("changed", File.ReadAllText(dbFile))

        ' A folder where the zip's file goes stops the unpacking: that is reported, and the zip stays.
        Dim blocked = NewFolder()
        Directory.CreateDirectory(Path.Combine(blocked, "ut.txt"))
        Assert.False(web.Compression.extractEmbeddedZipResource("data_static.zip", blocked, Nothing, True, True))
        ' Unlike the successful start-up unpacking, a failed one leaves the zip in the folder.
        Assert.True(File.Exists(Path.Combine(blocked, "data_static.zip")))
    End Sub

    <Fact>
    Public Sub RegistrySettingsAreKeptUnderTheAppsKeyAndTheMemoryDatabaseIsShared()
        Dim web = TestApp.WebUI
        ' The default comes back while no value is stored under the name.
        Assert.Equal("none", web.Registry.readSetting("ut_volume", "none"))
        web.Registry.writeSetting("ut_volume", 7)
        Assert.Equal(7, web.Registry.readSetting("ut_volume", "none"))
        ' Stored as a number under HKEY_CURRENT_USER\Software followed by the app's name, read
        ' straight from the registry.
        Assert.Equal(7, Microsoft.Win32.Registry.GetValue($"HKEY_CURRENT_USER\Software\{TestApp.AppName}", "ut_volume", Nothing))

        Assert.Same(web.InMemoryTempDB, web.MemDB)
        web.MemDB.executeSQL("create table if not exists ut_scratch (v)")
        ' Written through one property and read through the other, the row shows both reach the
        ' same in-memory database.
        web.InMemoryTempDB.Execute("insert into ut_scratch values (@v)", Au.DataAccess.SQLite.ToParams("v", "x"))
        Assert.Equal("x", web.MemDB.QuerySingle(Of String)("select v from ut_scratch"))
    End Sub
End Class
