Imports Launcher

' The config dialog and the launcher's fixperm and fixicons runs.
Public Class ConfigTests
    Inherits Harness

    <Fact>
    Public Sub ChangePathMovesTheInstallIntoAnEmptyFolderAndSavesIt()
        ' Of the three candidate folders, "full" holds a file and "nested" holds a subfolder, and
        ' both are expected to be refused with a message box. "new" is empty and is the one the
        ' install should move into.
        Dim old As String = InFolder("old"), full As String = InFolder("full"), nested As String = InFolder("nested"), target As String = InFolder("new")
        ' The install path is pointed at "old" instead of the harness's folder, so the last checks
        ' can show that the install left it.
        DBWrite(InstallDat, "Path", "Dir", old)
        Directory.CreateDirectory(full)
        File.WriteAllText(Path.Combine(full, "file.txt"), "")
        Directory.CreateDirectory(Path.Combine(nested, "sub"))
        Directory.CreateDirectory(target)
        ' With no releases given, Publish writes a version list holding only the launcher line, so
        ' the start-up check finds no game or image packages to install.
        Publish()
        RunForm(Sub(form)
                    ' The steps are queued before Button1 is clicked, because that click opens the
                    ' config dialog and does not return until the dialog closes. Answer's timer
                    ' keeps ticking in the dialog's message loop and plays the steps in this
                    ' order. The untitled windows are the messages expected after each refused
                    ' folder.
                    Answer(("Config Options", Sub(config) ChangePath(config, full)),
                           ("Browse For Folder", Sub(dialog) CType(dialog.AcceptButton, Button).PerformClick()),
                           ("", Sub(message) message.Close()),
                           ("Config Options", Sub(config) ChangePath(config, nested)),
                           ("Browse For Folder", Sub(dialog) CType(dialog.AcceptButton, Button).PerformClick()),
                           ("", Sub(message) message.Close()),
                           ("Config Options", Sub(config) ChangePath(config, target)),
                           ("Browse For Folder", Sub(dialog) CType(dialog.AcceptButton, Button).PerformClick()),
                           ("Config Options", Sub(config) DirectCast(config, Config).Button2.PerformClick()))
                    form.Button1.PerformClick()
                End Sub)
        ' Each refused folder must still hold exactly its earlier entries, so nothing was moved
        ' into it.
        Assert.Equal({"file.txt"}, Directory.GetFiles(full).Select(AddressOf Path.GetFileName))
        Assert.Equal({"sub"}, Directory.GetFileSystemEntries(nested).Select(AddressOf Path.GetFileName))
        Assert.False(Directory.Exists(old))
        ' The log and the Images folder turning up in "new" show that the install moved there. The
        ' saved path is expected with a trailing backslash added.
        Assert.True(File.Exists(Path.Combine(target, "Launcher.log")))
        Assert.True(Directory.Exists(Path.Combine(target, "Images")))
        Assert.Equal(target & "\", DBRead(InstallDat, "Path", "Dir", ""))
    End Sub

    ''' <summary>
    ''' The selected path is set before the dialog opens, so the next "Browse For Folder" step,
    ''' which only accepts, picks this folder.
    ''' </summary>
    Private Shared Sub ChangePath(config As Form, folder As String)
        DirectCast(config, Config).FolderBrowserDialog.SelectedPath = folder
        DirectCast(config, Config).btnChangePath.PerformClick()
    End Sub

    <Fact>
    Public Sub FixIconCacheButtonRelaunchesTheLauncherToDeleteTheCache()
        UpToDate()
        ' The cache file sits under AppData/Local in the test folder, which StartLauncher makes
        ' the launcher's HOME.
        Dim cache As String = Path.Combine(Directory.CreateDirectory(InFolder("AppData", "Local")).FullName, "IconCache.db")
        File.WriteAllText(cache, "")
        StartAndCheck()
        ' This click must open "Config Options", because the next Xdo waits 30 s for that title
        ' and then fails.
        Xdo("Nova Quest - Launcher", "mousemove --window %1 403 14 click 1")
        Xdo("Config Options", "mousemove --window %1 89 117 click 1")
        WaitFor(Function() Not File.Exists(cache), "the icon cache to be deleted")
    End Sub

    <Fact>
    Public Sub FixPermAndFixIconsEndWithoutStarting()
        Dim cache As String = Path.Combine(Directory.CreateDirectory(InFolder("AppData", "Local")).FullName, "IconCache.db")
        File.WriteAllText(cache, "")
        Dim fixicons As Process = StartLauncher("fixicons")
        Assert.True(fixicons.WaitForExit(30000))
        Assert.False(File.Exists(cache))
        ' Both runs must end by themselves within 30 s. The fixperm run must also leave no
        ' Launcher.log, which an ordinary start writes.
        Dim fixperm As Process = StartLauncher("fixperm")
        Assert.True(fixperm.WaitForExit(30000))
        Assert.Equal(0, fixperm.ExitCode)
        Assert.False(File.Exists(InFolder("Launcher.log")))
    End Sub
End Class
