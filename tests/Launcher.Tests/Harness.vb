Imports System.Runtime.ExceptionServices
Imports Launcher

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the stand-in site that test.sh serves (SITE_ROOT) with the game builds (GAMES),
' and an install folder of each test's own, named in Important.dat as the program keeps it.
Public MustInherit Class Harness
    Implements IDisposable

    Protected Shared ReadOnly SiteRoot As String = Environment.GetEnvironmentVariable("SITE_ROOT")
    Protected Shared ReadOnly Games As String = Environment.GetEnvironmentVariable("GAMES")
    Protected Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Protected Shared ReadOnly InstallDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Nova Quest - InstallDir\"
    Protected Shared ReadOnly InstallDat As String = InstallDir & "Important.dat"
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "novaquest-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly savedDat As String
    Private ReadOnly started As New List(Of Process)

    Protected Sub New()
        GlobalFunctions.CreateDirectory(InstallDir)
        savedDat = If(File.Exists(InstallDat), File.ReadAllText(InstallDat), Nothing)
        Directory.CreateDirectory(Folder)
        DBWrite(InstallDat, "Path", "Dir", Folder)
        DBWrite(InstallDat, "Startup", "AutoLaunch", "False")
        SetServer("1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In started.Where(Function(s) Not s.HasExited)
            p.Kill()
            p.WaitForExit()
        Next
        Process.Start("pkill", "-f " & Folder).WaitForExit()
        If savedDat Is Nothing Then File.Delete(InstallDat) Else File.WriteAllText(InstallDat, savedDat)
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    Protected Shared Sub SetServer(status As String)
        File.WriteAllText(Path.Combine(SiteRoot, "server.uptime"), status & vbCrLf)
    End Sub

    ' Publishes releases ("game:1.0.0.1", "images:1.0.0.1") oldest first, with this launcher's version.
    Protected Shared Sub Publish(ParamArray releases As String())
        Site.Site.Publish(SiteRoot, Games, Path.Combine(Bin, "Launcher.exe"), releases)
    End Sub

    Protected Shared Property VersionFile As String
        Get
            Return File.ReadAllText(Path.Combine(SiteRoot, "autoUpdate", "novaquest.version"))
        End Get
        Set(value As String)
            File.WriteAllText(Path.Combine(SiteRoot, "autoUpdate", "novaquest.version"), value)
        End Set
    End Property

    ' Puts a game build and an image version in the install folder, as an earlier update leaves them.
    Protected Sub Installed(gameVersion As String, imageVersion As String)
        File.Copy(Path.Combine(Games, gameVersion, "Nova Quest.exe"), Path.Combine(Folder, "Nova Quest.exe"))
        Directory.CreateDirectory(Path.Combine(Folder, "Images"))
        File.WriteAllText(Path.Combine(Folder, "Images", "image.version"), imageVersion)
    End Sub

    Protected Sub UpToDate()
        Installed("1.0.0.2", "1.0.0.1")
        Publish("game:1.0.0.1", "images:1.0.0.1", "game:1.0.0.2")
    End Sub

    Protected Function InFolder(ParamArray parts As String()) As String
        Return Path.Combine({Folder}.Concat(parts).ToArray())
    End Function

    Protected Function Log() As String
        Return If(File.Exists(InFolder("Launcher.log")), File.ReadAllText(InFolder("Launcher.log")), "")
    End Function

    ' The main window as the program makes it (My.Forms), shown on the one thread that the tests' windows
    ' live on (Mono hands every window's events to the first such thread), until its start-up check is
    ' done and its size settled; then check runs on that thread and the window is disposed.
    Private Shared ReadOnly work As New Concurrent.BlockingCollection(Of Action)
    Private Shared ReadOnly ui As Thread = StartThread()

    Private Shared Function StartThread() As Thread
        Dim t As New Thread(Sub()
                                For Each item As Action In work.GetConsumingEnumerable()
                                    item()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    Protected Shared Sub RunForm(check As Action(Of AutoUpdate), Optional watch As Action(Of AutoUpdate) = Nothing)
        Dim failure As ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim()
            work.Add(Sub()
                         Dim form As AutoUpdate = Global.Launcher.My.MyProject.Forms.AutoUpdate
                         Try
                             Dim shown As Boolean = False
                             AddHandler form.Shown, Sub() shown = True
                             watch?.Invoke(form)
                             form.Show()
                             Dim timeout As Date = Date.Now.AddSeconds(60)
                             Do
                                 Application.DoEvents()
                                 Thread.Sleep(10)
                             Loop Until (shown AndAlso Not form.tmrSize.Enabled) OrElse Date.Now > timeout
                             Assert.True(shown, "the start-up check did not end")
                             check(form)
                         Catch ex As Exception
                             failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             form.Dispose()
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    ' Answers the windows that the program opens on this thread, in order: each step is taken once a
    ' visible window with that title is open, and runs from the message loop, so it may open more. A step
    ' that waits 30 s closes the dialogs instead, so the test goes on to fail at its checks.
    Protected Shared Sub Answer(ParamArray steps As (Title As String, Act As Action(Of Form))())
        Dim index As Integer = 0, waited As Integer = 0
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   If index >= steps.Length Then timer.Stop() : Return
                                   Dim current As (Title As String, Act As Action(Of Form)) = steps(index)
                                   Dim window As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Text = current.Title)
                                   waited = If(window Is Nothing, waited + 1, 0)
                                   If waited > 300 Then
                                       timer.Stop()
                                       Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close())
                                   End If
                                   If window Is Nothing Then Return
                                   index += 1
                                   window.BeginInvoke(Sub() current.Act(window))
                               End Sub
        timer.Start()
    End Sub

    ' Starts the launcher as its users do, with HOME in the test's folder.
    Protected Function StartLauncher(Optional arguments As String = "", Optional directory As String = Nothing) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(If(directory, Bin), "Launcher.exe") & """ " & arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("HOME") = Folder
        Dim launcher As Process = Process.Start(info)
        started.Add(launcher)
        Return launcher
    End Function

    Protected Function StartAndCheck() As Process
        Dim launcher As Process = StartLauncher()
        WaitFor(Function() Log().Contains("Launcher OK."), "the update check")
        Return launcher
    End Function

    ' Runs xdotool on the launcher's windows, e.g. Xdo("Nova Quest - Launcher", "mousemove --window %1 461 14 click 1").
    Protected Shared Sub Xdo(title As String, command As String)
        Using xdotool As Process = Process.Start("xdotool", "search --sync --onlyvisible --name """ & title & """ windowfocus --sync %1 " & command)
            If xdotool.WaitForExit(30000) Then Return
            xdotool.Kill()
            Assert.True(False, "no window " & title)
        End Using
    End Sub

    Protected Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim timeout As Date = Date.Now.AddSeconds(seconds)
        Do
            Try
                If condition() Then Return
            Catch ex As IOException
            End Try
            Assert.True(Date.Now < timeout, "timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub
End Class
