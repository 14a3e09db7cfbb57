Imports Launcher

' Start-up and exit, and the rules they rest on: Important.dat, the window's growth, the log.
Public Class StartupTests
    Inherits Harness

    <Fact>
    Public Sub StartWritesTheLogTheFoldersAndTheShortcut()
        UpToDate()
        StartAndCheck()
        ' The log must hold exactly these two lines, so the start-up check wrote nothing more.
        Assert.Equal({"Started launcher...", "Launcher OK."}, File.ReadAllLines(InFolder("Launcher.log")))
        Assert.True(Directory.Exists(InstallDir))
        ' These lines are what the WScriptShortcut stub saves. BaseDirectory ends in "/" under
        ' Mono, so the slash is trimmed before the expected backslash paths are built.
        Assert.Equal({"TargetPath=" & Bin.TrimEnd("/"c) & "\Launcher.exe", "WorkingDirectory=" & Bin.TrimEnd("/"c), "WindowStyle=4"}, File.ReadAllLines(InFolder("eol.lnk")))
    End Sub

    <Fact>
    Public Sub ExitDeletesPendingOverwritesAndEnds()
        UpToDate()
        ' A leftover pending-overwrite file is planted before the start. The click below must end
        ' the launcher within 10 s, with the file gone.
        File.WriteAllText(InFolder("Nova Quest.dll.PendingOverwrite"), "")
        Dim launcher As Process = StartAndCheck()
        Xdo("Nova Quest - Launcher", "mousemove --window %1 461 14 click 1")
        Assert.True(launcher.WaitForExit(10000))
        Assert.False(File.Exists(InFolder("Nova Quest.dll.PendingOverwrite")))
    End Sub

    <Fact>
    Public Sub ImportantDatKeepsSectionsKeysAndDefaults()
        Dim dat As String = InFolder("Important.dat")
        Assert.Equal("False", DBRead(dat, "Startup", "AutoLaunch", "False"))
        ' The file is written by hand with spaces round "=", a trailing space and a comment line.
        ' The expected lines show that DBWrite matches section and key regardless of case and
        ' keeps the key as given, appends a new key at the end of its section, and appends a new
        ' section at the end of the file.
        File.WriteAllLines(dat, {"[Path]", "Dir = C:\Games ", "[Startup]", "; note", "AutoLaunch=False"})
        DBWrite(dat, "startup", "autolaunch", "True")
        DBWrite(dat, "Path", "Size", "3")
        DBWrite(dat, "Other", "Key", "Value")
        Assert.Equal({"[Path]", "Dir = C:\Games ", "Size=3", "[Startup]", "; note", "autolaunch=True", "[Other]", "Key=Value"}, File.ReadAllLines(dat))
        ' Reads ignore case and trim the value. A key asked for in the wrong section gives the
        ' default.
        Assert.Equal("C:\Games", DBRead(dat, "PATH", "dir", "-"))
        Assert.Equal("True", DBRead(dat, "Startup", "AutoLaunch", "-"))
        Assert.Equal("-", DBRead(dat, "Startup", "Dir", "-"))
    End Sub

    <Fact>
    Public Sub UnreachableUpdateInfoGrowsTheWindowAndShowsTheLogButton()
        File.Delete(Path.Combine(SiteRoot, "autoUpdate", "novaquest.version"))
        RunForm(Sub(form)
                    Assert.StartsWith("Cannot get update info", form.Label1.Text)
                    Assert.True(form.btnPlay.Enabled)
                    ' With the version list gone the check fails, and the window is expected at
                    ' its grown height of 436 with the log button shown.
                    Assert.Equal(436, form.Height)
                    Assert.True(form.btnLog.Visible)
                    Assert.True(form.Label3.Visible)
                End Sub)
        Assert.Contains("Update failed to get URL.", Log())
    End Sub
End Class
