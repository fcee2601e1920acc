Imports System.IO
Imports Xunit

'One test a job of the updater, each through the real ComboLiveUpdate.exe in its own copy of the program's folder.
Public Class LiveUpdateTests
    ''' <summary>
    ''' The two multi-user facts write this content as Settings/WINa86pz.dll before starting the
    ''' program; the value is used as it stands.
    ''' </summary>
    Private Const MultiUserCode As String = "<root><UConfig>qfzqj76me23bp</UConfig></root>"

    'Serves a release with this manifest and runs the program with Direct.txt to its end.
    Private Shared Sub RunWithDirectTxt(ByVal app As AppFolder, ByVal manifest As String)
        app.ServeRelease(manifest)
        ' Direct.txt is written empty, so only its presence counts; the newer-parts fact then
        ' checks that the program has removed it.
        app.Write("Direct.txt", "")
        ' RunToEnd fails the test unless the program exits by itself within 90 seconds, so with
        ' Direct.txt no click may be needed.
        app.RunToEnd()
    End Sub

    <Fact>
    Public Sub StartsWithTheShippedSettingsAndEndsWithoutThem()
        Using app As New AppFolder()
            ' With the shipped settings file gone, the program shows Configuration Error, and
            ' clicking its OK must end the process within 30 seconds.
            File.Delete(Path.Combine(app.Dir, "Settings", "WINa86pz.dll"))
            Dim p As Process = app.Run("ComboLiveUpdate.exe")
            AppFolder.Window("Configuration Error")
            AppFolder.Click("OK")
            Assert.True(p.WaitForExit(30000))
        End Using
        'With nothing listening at the proxy, both update hosts fail: the maintenance message, then the window.
        Using app As New AppFolder()
            ' The proxy setting names a port where nothing listens, so each manifest request
            ' through it is refused.
            app.PointProxyAtFreePort()
            Dim p As Process = app.Run("ComboLiveUpdate.exe")
            AppFolder.Window("OK")
            ' The message box is found by its OK button; by then both failures must be logged,
            ' each on its own line holding DownloadUpdatexml Exception, so the count of such lines
            ' is 2.
            Assert.Equal(2, app.Text("LiveUpdateCombo.txt").Split(ChrW(10)).Count(Function(l) l.Contains("DownloadUpdatexml Exception")))
            AppFolder.Click("OK")
            AppFolder.Window("Combo Live Update")
            AppFolder.Window("Updating From : http://liveupdate.northwindapi.example")
            ' The window stays open, so the process is still running here; Dispose kills it before
            ' deleting the folder.
            Assert.False(p.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub FetchesTheManifestThroughTheProxy()
        Using app As New AppFolder()
            ' All four versions are 1.0; the fact only compares the manifest the program saved in
            ' Temp with the served one, as text.
            RunWithDirectTxt(app, AppFolder.Manifest("1.0", "1.0", "1.0", "1.0"))
            Assert.Equal(File.ReadAllText(Path.Combine(app.Release, "LiveUpdate", "WebtelComboLiveUpdate.xml")), app.Text("Temp/WebtelComboLiveUpdate.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub WithDirectTxtUpdatesOnlyNewerPartsAndOnlyWhenTheComboVersionIsNewer()
        Using app As New AppFolder()
            ' Given this manifest, the parts set to 2.0 are unpacked, which the marker .txt inside
            ' each zip shows, while ComboLiveUpdate1, set to 1.0, is not.
            RunWithDirectTxt(app, AppFolder.Manifest("2.0", "1.0", "2.0", "2.0"))
            app.WaitForProduct()
            Assert.True(File.Exists(Path.Combine(app.Dir, "WebtelComboPack.txt")))
            Assert.True(File.Exists(Path.Combine(app.Dir, "Other.txt")))
            Assert.False(File.Exists(Path.Combine(app.Dir, "ComboLiveUpdate1.txt")))
            Assert.False(File.Exists(Path.Combine(app.Dir, "Direct.txt")))
        End Using
        Using app As New AppFolder()
            ' Only the webecombo version is 1.0 here: Temp must hold just the manifest, so no zip
            ' was fetched and no UpdateVer backup was made, yet the product is still started.
            RunWithDirectTxt(app, AppFolder.Manifest("2.0", "2.0", "2.0", "1.0"))
            app.WaitForProduct()
            Assert.Equal({"WebtelComboLiveUpdate.xml"}, Directory.GetFiles(Path.Combine(app.Dir, "Temp")).Select(AddressOf Path.GetFileName))
            Assert.False(Directory.Exists(Path.Combine(app.Dir, "UpdateVer")))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsAllPartsBacksUpAndInstallsThemAndStartsTheProduct()
        Using app As New AppFolder()
            app.ServeRelease(AppFolder.Manifest("2.0", "2.0", "2.0", "2.0"))
            ' A DBConnect.dll with known content lets the fact tell the backup (old) from the copy
            ' installed from Other.zip (new).
            app.Write("DBConnect.dll", "old")
            ' The installed manifest is read before the run, to be matched against its backup in
            ' UpdateVer/Ver0.
            Dim installed As String = app.Text("Config/WebtelComboLiveUpdate.xml")
            app.RunToEnd()
            app.WaitForProduct()
            ' The log must hold exactly three lines with .zip Download Complete, one for each zip.
            Assert.Equal(3, app.Text("LiveUpdateCombo.txt").Split(ChrW(10)).Count(Function(l) l.Contains(".zip Download Complete")))
            For Each part As String In {"WebtelComboPack.txt", "ComboLiveUpdate1.txt", "Other.txt", "UpdateVer/Ver0/WebtelComboPack.exe", "UpdateVer/Ver0/ComboLiveUpdate.exe"}
                Assert.True(File.Exists(Path.Combine(app.Dir, part)), part)
            Next
            Assert.Equal("new", app.Text("DBConnect.dll"))
            Assert.Equal("old", app.Text("UpdateVer/Ver0/DBConnect.dll"))
            Assert.Equal(installed, app.Text("UpdateVer/Ver0/WebtelComboLiveUpdate.xml"))
            Assert.Equal(File.ReadAllText(Path.Combine(app.Release, "LiveUpdate", "WebtelComboLiveUpdate.xml")), app.Text("Config/WebtelComboLiveUpdate.xml"))
            Assert.False(Directory.Exists(Path.Combine(app.Dir, "Temp")))
            Assert.Contains("TaxSrv ISClosedByUs", app.Text("LiveUpdateCombo.txt"))
        End Using
        'A part missing on the server stops the update before any file is moved.
        Using app As New AppFolder()
            app.ServeRelease(AppFolder.Manifest("2.0", "2.0", "2.0", "2.0"))
            File.Delete(Path.Combine(app.Release, "LiveUpdate", "webecombo", "ComboLiveUpdate1.zip"))
            Dim installed As String = app.Text("Config/WebtelComboLiveUpdate.xml")
            app.RunToEnd()
            Assert.True(File.Exists(Path.Combine(app.Dir, "ComboLiveUpdate.exe")))
            ' ComboLiveUpdate.exe still in place and the unchanged Config manifest show that
            ' nothing was moved or replaced.
            Assert.Equal(installed, app.Text("Config/WebtelComboLiveUpdate.xml"))
        End Using
        'A zip that can't be opened, or whose entry is corrupt, rolls the files back and starts the tax service again.
        For Each corrupt As Action(Of String) In {Sub(zip) File.WriteAllText(zip, "not a zip"), AddressOf CorruptEntry}
            Using app As New AppFolder()
                app.ServeRelease(AppFolder.Manifest("2.0", "2.0", "2.0", "2.0"))
                ' Only Other.zip is damaged, so the other parts may unpack before the failure that
                ' must be rolled back.
                corrupt(Path.Combine(app.Release, "LiveUpdate", "webecombo", "Other.zip"))
                app.Write("DBConnect.dll", "old")
                Dim installed As String = app.Text("Config/WebtelComboLiveUpdate.xml")
                Dim p As Process = app.Run("ComboLiveUpdate.exe")
                ' Click waits up to 60 seconds for a window titled OK, then clicks it to dismiss
                ' the error message.
                AppFolder.Click("OK")
                Assert.True(p.WaitForExit(30000))
                ' The old DBConnect.dll content proves the backup was restored over whatever
                ' Other.zip had put there.
                Assert.Equal("old", app.Text("DBConnect.dll"))
                Assert.Equal(installed, app.Text("Config/WebtelComboLiveUpdate.xml"))
                Assert.Contains("TaxSrv ISClosedByUs", app.Text("LiveUpdateCombo.txt"))
            End Using
        Next
    End Sub

    'Writes a zip holding DBConnect.dll stored as it is, then changes a byte of its content, so that it fails its CRC check.
    Private Shared Sub CorruptEntry(ByVal zipPath As String)
        ' With no compression, the entry's bytes are stored verbatim, so the literal text new can
        ' be found in the file.
        Using zip As New Ionic.Zip.ZipFile() With {.CompressionLevel = Ionic.Zlib.CompressionLevel.None}
            zip.AddEntry("DBConnect.dll", "new")
            zip.Save(zipPath)
        End Using
        Dim bytes As Byte() = File.ReadAllBytes(zipPath)
        ' Code page 28591 maps each byte to one char, so the string index is the byte offset; the
        ' first new lies in the entry data after its header, and writing N there leaves the stored
        ' CRC unmatched.
        bytes(Text.Encoding.GetEncoding(28591).GetString(bytes).IndexOf("new")) = AscW("N")
        File.WriteAllBytes(zipPath, bytes)
    End Sub

    <Fact>
    Public Sub MultiUserWithLocalDllCopiesTheUpdateFromTheServersShare()
        Using app As New AppFolder()
            app.Write("Settings/WINa86pz.dll", MultiUserCode)
            ' The fact checks that the program deletes local.dll by the end.
            app.Write("local.dll", "")
            ' The release is only laid out, not served, so the update must come from the folder
            ' ServerName names.
            app.MakeRelease(AppFolder.Manifest("2.0", "2.0", "2.0", "2.0"))
            ' ServerName points at the release folder, written with backslashes and without the
            ' leading slash.
            app.Write(":/Program Files/MySQL/MySQL Server 5.0/Settings/Config.xml", "<root><ServerName>" & app.Release.TrimStart("/"c).Replace("/", "\") & "</ServerName></root>")
            app.RunToEnd()
            app.WaitForProduct()
            Assert.True(File.Exists(Path.Combine(app.Dir, "ComboLiveUpdate1.txt")))
            Assert.Equal("new", app.Text("DBConnect.dll"))
            Assert.False(File.Exists(Path.Combine(app.Dir, "local.dll")))
        End Using
    End Sub

    <Fact>
    Public Sub MultiUserWithoutLocalDllMovesTheDownloadsToTheServersShare()
        Using app As New AppFolder()
            app.Write("Settings/WINa86pz.dll", MultiUserCode)
            ' Here the release is served and the share starts with only its empty folders, so
            ' everything found there was moved by the program.
            app.ServeRelease(AppFolder.Manifest("2.0", "2.0", "2.0", "2.0"))
            Dim share As String = Path.Combine(app.Dir, "share")
            Directory.CreateDirectory(Path.Combine(share, "Liveupdate", "Webecombo"))
            app.Write(":/Program Files/MySQL/MySQL Server 5.0/Settings/Config.xml", "<root><ServerName>" & share.TrimStart("/"c).Replace("/", "\") & "</ServerName></root>")
            app.RunToEnd()
            app.WaitForProduct()
            Assert.True(File.Exists(Path.Combine(app.Dir, "ComboLiveUpdate1.txt")))
            Assert.True(File.Exists(Path.Combine(share, "Liveupdate", "WebtelComboLiveUpdate.xml")))
            ' The file names are sorted before comparing, because Directory.GetFiles returns them
            ' in no set order.
            Assert.Equal({"ComboLiveUpdate1.zip", "Other.zip", "WebtelComboPack.zip"}, Directory.GetFiles(Path.Combine(share, "Liveupdate", "Webecombo")).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Public Sub StopDownloadAsksAndClosesOnlyOnYes()
        Using app As New AppFolder()
            ' As in the first fact, both manifest requests fail, so the maintenance message comes
            ' first and its OK must be clicked.
            app.PointProxyAtFreePort()
            Dim p As Process = app.Run("ComboLiveUpdate.exe")
            AppFolder.Click("OK")
            AppFolder.Click("Stop Download")
            AppFolder.Window("Live Update")
            ' Answering No must close only the question; the main window stays and the process
            ' keeps running.
            AppFolder.Click("No")
            AppFolder.WaitFor(Function() Not AppFolder.Visible("Live Update"), "the question to close")
            Assert.True(AppFolder.Visible("Combo Live Update"))
            Assert.False(p.HasExited)
            AppFolder.Click("Stop Download")
            AppFolder.Click("Yes")
            ' Answering Yes must end the process within 30 seconds.
            Assert.True(p.WaitForExit(30000))
        End Using
    End Sub
End Class
