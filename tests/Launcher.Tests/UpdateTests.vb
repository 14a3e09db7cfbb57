Imports Launcher

' Server status, update check, game update, launch, auto launch and self-update.
Public Class UpdateTests
    Inherits Harness

    <Fact>
    Public Sub ServerStatusSetsTheTipAndTheDownLabel()
        Installed("1.0.0.1", "1.0.0.1")
        Publish("game:1.0.0.1", "images:1.0.0.1")
        ' Each tuple holds the status written to server.uptime, the expected tooltip and whether
        ' the down label shows. Nothing deletes the file instead. RunForm disposes the form, so
        ' each pass gets a new window.
        For Each status In {("1", "Server is up and accepting connections.", False), ("0", "Server is down!", True), (Nothing, "Server status is unknown!", False)}
            If status.Item1 Is Nothing Then File.Delete(Path.Combine(SiteRoot, "server.uptime")) Else SetServer(status.Item1)
            RunForm(Sub(form)
                        Assert.Equal(status.Item2, form.tTipHelp.GetToolTip(form.pBoxMain))
                        Assert.Equal(status.Item3, form.Label5.Visible)
                    End Sub)
        Next
    End Sub

    <Fact>
    Public Sub FreshInstallAppliesEveryReleaseInOrder()
        Publish("game:1.0.0.1", "images:1.0.0.1", "game:1.0.0.2")
        Dim desktopLink As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Nova Quest - Launcher.lnk")
        ' The desktop shortcut is deleted first, so the last assertion proves this run wrote it.
        File.Delete(desktopLink)
        Dim steps As New List(Of String), progress As New List(Of String), tallest As Integer
        RunForm(Sub(form)
                    Assert.Equal("You are up to date!", form.Label1.Text)
                    Assert.True(form.btnPlay.Enabled)
                    Assert.Equal(248, form.Height)
                End Sub,
                Sub(form)
                    ' These handlers are added by RunForm's watch before the form is shown, so
                    ' they record every label, progress text and height change made during the
                    ' start-up check.
                    AddHandler form.Label1.TextChanged, Sub() steps.Add(form.Label1.Text)
                    AddHandler form.cpbMain.TextChanged, Sub() progress.Add(form.cpbMain.Text)
                    AddHandler form.Resize, Sub() tallest = Math.Max(tallest, form.Height)
                End Sub)
        ' Three pending releases count down as 3, 2, 1.
        Assert.Equal({"3 update(s) remaining.", "2 update(s) remaining.", "1 update(s) remaining."}, steps.Where(Function(s) s.EndsWith("remaining.")))
        Assert.Contains(progress, Function(p) p.StartsWith("Downloading"))
        Assert.Contains(progress, Function(p) p.StartsWith("Extracting"))
        ' 436 is the grown height reached while updating, and 248 is the settled height checked
        ' above.
        Assert.Equal(436, tallest)
        Assert.Equal("1.0.0.2", FileVersionInfo.GetVersionInfo(InFolder("Nova Quest.exe")).ProductVersion)
        ' The image package's only entry is Images/1.0.0.1.txt, which is expected to be extracted,
        ' with image.version recording the release.
        Assert.Equal("1.0.0.1", File.ReadAllText(InFolder("Images", "image.version")))
        Assert.True(File.Exists(InFolder("Images", "1.0.0.1.txt")))
        Assert.Contains("TargetPath=", File.ReadAllText(desktopLink))
    End Sub

    <Fact>
    Public Sub LaterStartInstallsOnlyTheNewRelease()
        Installed("1.0.0.2", "1.0.0.1")
        Publish("game:1.0.0.1", "images:1.0.0.1", "game:1.0.0.2", "game:1.0.0.3")
        Dim steps As New List(Of String)
        RunForm(Sub(form) Assert.Equal("You are up to date!", form.Label1.Text),
                Sub(form) AddHandler form.Label1.TextChanged, Sub() steps.Add(form.Label1.Text))
        Assert.Equal({"1 update(s) remaining."}, steps.Where(Function(s) s.EndsWith("remaining.")))
        Assert.Equal("1.0.0.3", FileVersionInfo.GetVersionInfo(InFolder("Nova Quest.exe")).ProductVersion)
    End Sub

    <Fact>
    Public Sub UpToDateStartEnablesLaunch()
        UpToDate()
        RunForm(Sub(form)
                    Assert.True(form.btnPlay.Enabled)
                    Assert.Equal("Launch Game", form.btnPlay.Text)
                    Assert.Equal(248, form.Height)
                End Sub)
        Assert.EndsWith("Launcher OK." & Environment.NewLine, Log())
    End Sub

    <Fact>
    Public Sub BadUpdateDataIsRefused()
        Dim zeros As New String("0"c, 32)
        For Each bad In {(New Func(Of String, String)(Function(v) "no version data"), "Gathering update data failed!"),
                         (Function(v) v.Replace(Site.Site.MD5Hex(Path.Combine(SiteRoot, "autoUpdate", "1.0.0.1", "package.zip")), zeros), "Error: File download failed, please try again later!"),
                         (Function(v) v.Replace(Site.Site.MD5Hex(Path.Combine(Games, "1.0.0.1", "Nova Quest.exe")), zeros), "Error: Update is invalid, please try again later! (2)")}
            ' Each pass publishes afresh, since the previous pass left the list altered.
            Publish("game:1.0.0.1")
            VersionFile = bad.Item1(VersionFile)
            RunForm(Sub(form)
                        Assert.Equal(bad.Item2, form.Label1.Text)
                        Assert.Equal("Cannot Launch!", form.btnPlay.Text)
                    End Sub)
            ' Every refused case must leave no game file in the install folder.
            Assert.Empty(Directory.GetFiles(Folder, "Nova Quest.*"))
        Next
        ' A folder where the extracted image file should go makes writing it fail, and
        ' image.version must then not be written.
        Directory.CreateDirectory(InFolder("Images", "1.0.0.1.txt")) ' an image that can't be written
        Publish("game:1.0.0.1", "images:1.0.0.1")
        RunForm(Sub(form) Assert.Equal("Error: Update failed, please try again later! (5)", form.Label1.Text))
        Assert.False(File.Exists(InFolder("Images", "image.version")))
    End Sub

    <Fact>
    Public Sub LaunchGameStartsTheGameAndEnds()
        UpToDate()
        Dim launcher As Process = StartAndCheck()
        Xdo("Nova Quest - Launcher", "mousemove --window %1 264 221 click 1")
        Assert.True(launcher.WaitForExit(10000))
        WaitFor(Function() File.Exists(InFolder("Nova Quest.ran")), "the game")
        Assert.StartsWith("1.0.0.2", File.ReadAllText(InFolder("Nova Quest.ran")))
    End Sub

    <Fact>
    Public Sub AutoLaunchIsSavedAndLaunchesAtTheNextStart()
        UpToDate()
        Dim first As Process = StartAndCheck()
        ' This click is expected to set auto launch. xdotool takes the name as a regular
        ' expression, so "^Launcher$" matches only the window titled exactly "Launcher", which is
        ' then dismissed.
        Xdo("Nova Quest - Launcher", "mousemove --window %1 375 232 click 1")
        Xdo("^Launcher$", "key Return")
        Thread.Sleep(1000) ' the note goes before the window takes clicks again
        Assert.Equal("True", DBRead(InstallDat, "Startup", "AutoLaunch", ""))
        Xdo("Nova Quest - Launcher", "mousemove --window %1 461 14 click 1")
        Assert.True(first.WaitForExit(10000))
        ' The harness wrote AutoLaunch as False, so this second start must exit within 60 s and
        ' run the game only because of the saved True.
        Assert.True(StartLauncher().WaitForExit(60000))
        WaitFor(Function() File.Exists(InFolder("Nova Quest.ran")), "the game")
    End Sub

    <Fact>
    Public Sub SelfUpdateSwapsInTheNewLauncherAndRestarts()
        Installed("1.0.0.2", "1.0.0.1")
        Dim nextLauncher As String = Environment.GetEnvironmentVariable("NEXT_LAUNCHER")
        ' The launcher line of the version list now carries NEXT_LAUNCHER's version and hashes,
        ' which should make the started launcher offer to update itself.
        Site.Site.Publish(SiteRoot, Games, nextLauncher, {"game:1.0.0.1", "images:1.0.0.1", "game:1.0.0.2"})
        ' The launcher runs from a copy in the test folder, so replacing its exe leaves the test's
        ' own Bin untouched.
        Dim app As String = Directory.CreateDirectory(InFolder("app")).FullName
        For Each file As String In Directory.GetFiles(Bin, "*.dll").Concat(Directory.GetFiles(Bin, "Launcher.exe*"))
            IO.File.Copy(file, Path.Combine(app, Path.GetFileName(file)))
        Next
        StartLauncher(directory:=app)
        Xdo("New Launcher Version Detected!", "key Return")
        ' The swap is done once the copy's exe is byte-for-byte the new launcher. The restarted
        ' launcher must then finish its check and leave no Launcher.old.
        WaitFor(Function() File.ReadAllBytes(Path.Combine(app, "Launcher.exe")).SequenceEqual(File.ReadAllBytes(nextLauncher)), "the new launcher")
        WaitFor(Function() Log().Contains("Launcher OK.") AndAlso Not File.Exists(InFolder("Launcher.old")), "the new launcher's check")
    End Sub
End Class
