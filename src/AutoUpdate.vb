Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ComponentModel
Imports Ionic.Zip
Imports System.Security.Cryptography
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32


Public Class AutoUpdate
    ''' <summary>
    ''' Loop flag for the While Not finished loops in CheckForUpdates and CheckForLauncherUpdates.
    ''' It is set to True on the up-to-date path and on most error paths, and that stops the loop.
    ''' </summary>
    Private finished As Boolean = False
    ''' <summary>
    ''' Base address for the version list, game packages (version folder plus "/package.zip"), image
    ''' packages (under "images/") and the launcher zip.
    ''' </summary>
    Private domain As String = "https://novaquest.example/autoUpdate/"
    Private versionFile As String = domain & "novaquest.version"
    ''' <summary>
    ''' Only DownloadFileCallback sets this to True. The polling loops reset it to False before each
    ''' DownloadFileAsync and then spin until it flips.
    ''' </summary>
    Private downloaded As Boolean = False
    ''' <summary>
    ''' Plain-text status resource read by CheckOnline. A first line of "1" counts as the server
    ''' being up.
    ''' </summary>
    Private uptimeFile As String = "http://novaquest.example/server.uptime"
    ''' <summary>
    ''' Entry count of the zip being extracted. MyExtractProgress divides totalCount by it to fill
    ''' the second progress bar.
    ''' </summary>
    Private totalFiles As Integer
    ''' <summary>
    ''' Number of zip entries started so far in the current extraction. It is reset to zero before
    ''' each pass.
    ''' </summary>
    Private totalCount As Integer
    Private fonts As PrivateFontCollection
    Private errorString As String
    Dim timerCount As Integer = 2
    ''' <summary>
    ''' Collapsed window height in pixels. tmrSize_Tick shrinks the window toward it when sizeUp is
    ''' False.
    ''' </summary>
    Dim sizeSmall As Integer = 248
    ''' <summary>
    ''' Expanded window height in pixels. tmrSize_Tick grows the window toward it when sizeUp is
    ''' True.
    ''' </summary>
    Dim sizeLarge As Integer = 435
    Dim sizeUp As Boolean = False
    ''' <summary>
    ''' Becomes True when CheckForUpdates begins. This comes after the saved auto-launch setting is
    ''' loaded into chkLaunch, so that programmatic change shows no note.
    ''' </summary>
    Private started As Boolean = False
    ''' <summary>
    ''' Flipped on every tmrCheck tick to alternate the log button between two images.
    ''' </summary>
    Private logHighlighted As Boolean
    ''' <summary>
    ''' False until the embedded browser's first navigation. webBrowser2_Navigating lets that one
    ''' through and cancels every later one.
    ''' </summary>
    Private willNavigate As Boolean
    ''' <summary>
    ''' Set by webBrowser2_Navigating for links outside the site. Doc_Complete then hides the
    ''' browser and shows a failure text instead.
    ''' </summary>
    Private badpage As Boolean
    ''' <summary>
    ''' Cursor offset from the window's top-left corner, captured at mouse down. Drag_MouseMove
    ''' subtracts it so the window keeps the same grip point while dragged.
    ''' </summary>
    Private X, Y As Integer
    ''' <summary>
    ''' Server state from CheckOnline: 1 means up, 0 means down, -1 means unknown because the status
    ''' request failed. ChangeLogo maps each value to an image and tooltip, and the first
    ''' auto-launch path requires 1.
    ''' </summary>
    Private onlineServer As Integer
    Private newPoint As New Point()
    ''' <summary>
    ''' Step counter for tmrLogo_Tick's animation, cycling through 0 to 4.
    ''' </summary>
    Private logo As Integer = 0
    ''' <summary>
    ''' Set at the very end of the constructor. AutoUpdate_Shown returns early while it is still
    ''' False.
    ''' </summary>
    Private constructed As Boolean = False


    ''' <summary>
    ''' Windows shell call that assigns an explicit AppUserModelID to the current process.
    ''' SetupStartup passes a fixed ID and ignores any failure.
    ''' </summary>
    <DllImport("shell32.dll", SetLastError:=True)>
    Private Shared Sub SetCurrentProcessExplicitAppUserModelID(<MarshalAs(UnmanagedType.LPWStr)> ByVal AppID As String)
    End Sub

    <DllImport("user32.dll", SetLastError:=True)>
    Friend Shared Function MoveWindow(hWnd As IntPtr, X As Integer, Y As Integer, nWidth As Integer, nHeight As Integer, bRepaint As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Clips the window to a rounded outline on every paint, so the shape follows the current size
    ''' while tmrSize_Tick changes the height.
    ''' </summary>
    Private Sub AutoUpdate_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim oGraphicsPath As New GraphicsPath()
        oGraphicsPath.StartFigure()
        ' Each arc uses a 30x30 box, which gives corners of radius 15 at the top-left,
        ' bottom-right and bottom-left. The top-right corner stays square because the lines run
        ' straight to (Width, 0).
        oGraphicsPath.AddArc(New Rectangle(0, 0, 30, 30), 180, 90)
        oGraphicsPath.AddLine(30, 0, Me.Width - 30, 0)
        oGraphicsPath.AddLine(Me.Width, 0, Me.Width, 0)
        oGraphicsPath.AddLine(Me.Width, 30, Me.Width, Me.Height - 20)
        oGraphicsPath.AddArc(New Rectangle(Me.Width - 30, Me.Height - 30, 30, 30), 0, 90)
        oGraphicsPath.AddLine(Me.Width - 30, Me.Height, 30, Me.Height)
        oGraphicsPath.AddArc(New Rectangle(0, Me.Height - 30, 30, 30), 90, 90)
        oGraphicsPath.CloseFigure()
        ' Setting Region hides every pixel outside the path, both for drawing and for mouse hits.
        Me.Region = New Region(oGraphicsPath)
    End Sub


    ''' <summary>
    ''' Builds the form. SuspendLayout and ResumeLayout wrap designer setup, DPI measurement,
    ''' startup setup and scaling, so layout is recomputed once at the end.
    ''' </summary>
    Sub New()
        MyBase.New()
        ' Fixing en-US makes Format and ToString output, such as the decimal point in "1.43 MB",
        ' independent of the user's regional settings.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        ' Or keeps the protocols already enabled and adds TLS 1.2 for the HTTPS requests made
        ' later through WebRequest and WebClient.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

        SuspendLayout()

        ' Reuses the icon embedded in the running executable as the window icon.
        Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        InitializeComponent()
        ' Stores DpiX in DPIValue and 96 divided by it in DPISize before the two scaling calls
        ' run.
        DPISetup()
        ' Fills CPath and InstallDir for every later method. For the fixperm and fixicons
        ' arguments it ends the process, so nothing after it runs.
        SetupStartup()
        ScaleDPI(Me)
        ScaleDPIFont(Me)
        ResumeLayout()
        ' Marks construction as complete. Any Shown event raised before this line is ignored by
        ' AutoUpdate_Shown.
        constructed = True
    End Sub

    ''' <summary>
    ''' Records where inside the window the cursor was pressed. For example, a cursor at (500, 300)
    ''' with the form at (400, 250) stores X = 100 and Y = 50.
    ''' </summary>
    Private Sub Drag_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown, pBoxMain.MouseDown
        X = Control.MousePosition.X - Me.Location.X
        Y = Control.MousePosition.Y - Me.Location.Y
    End Sub

    ''' <summary>
    ''' While the left button is held, moves the window so the stored offset is kept. With X = 100
    ''' and Y = 50, a cursor at (520, 310) puts the form at (420, 260).
    ''' </summary>
    Private Sub Drag_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove, pBoxMain.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            newPoint = MousePosition
            newPoint.X -= (X)
            newPoint.Y -= (Y)
            Me.Location = newPoint
        End If
    End Sub


    ''' <summary>
    ''' Main update routine, called from AutoUpdate_Shown. It downloads the version list and stops
    ''' on a launcher version mismatch. It then counts pending game and image updates against the
    ''' installed versions and installs one package per pass of the While loop, until a recount
    ''' reaches zero or an error sets finished. Each failure shows a label message and most also
    ''' write a log entry.
    ''' </summary>
    Public Sub CheckForUpdates()
        Try

            ' The saved auto-launch flag is loaded before started is set to True, so
            ' chkLaunch_CheckedChanged saves it back without showing its Shift-key note.
            chkLaunch.Checked = DBRead(InstallDir & "Important.dat", "Startup", "AutoLaunch", "False")

            started = True
            finished = False

            ' One WebClient serves every package download of this run. Its completion and progress
            ' handlers are attached further down, once the list has parsed.
            Dim client = New WebClient()
            Dim response As HttpWebResponse
            Try
                ' A failure here (no network, name lookup, HTTP error) takes the offline path. The
                ' window grows, the play button is enabled as "Launch Game" and the routine
                ' returns without checking versions.
                response = DirectCast(WebRequest.Create(versionFile).GetResponse(), HttpWebResponse)

            Catch ex As Exception
                Label1.Text = "Cannot get update info, are you connected to the internet and the website online? You can still attempt to launch the game."
                cpbMain.Bar1.Value = 0
                cpbMain.Bar2.Value = 0
                finished = True
                Button1.Enabled = True
                tmrCheck.Enabled = False
                ChangeLogo()
                btnPlay.Text = "Launch Game"
                btnPlay.Focus()
                cpbMain.Text = "Failed"
                btnPlay.Enabled = True
                WriteLog("Update failed to get URL.", ex)
                sizeUp = True
                tmrSize.Enabled = True
                Exit Sub
            End Try

            Dim reader As New StreamReader(response.GetResponseStream())
            ' Splitting on CR alone leaves an LF at the start of each following element. The loop
            ' below strips both CR and LF from every entry line.
            Dim data As String() = reader.ReadToEnd().Split(ControlChars.Cr)
            reader.Close()

            Try
                ' Errors are swallowed, so a folder that already exists or cannot be created does
                ' not stop the check.
                CreateDirectory(CPath & "Images\")
            Catch
            End Try

            Dim totalCountOld As Integer = -1
            Dim fileCount As Integer = 0
            Dim fileCountExe As Integer = 0
            Dim fileCountImg As Integer = 0
            Dim vString As String

            Dim f As VersionData() 'array of objects
            Dim fo As Version 'single off object
            Dim fi As Version 'single off image
            Try
                ReDim f(data.Count - 2) 'assign what we want to equal to, flagging the vbnewline chars
                Dim newDat As String()
                For i As Integer = 0 To data.Count - 2
                    data(i) = data(i).Replace(vbCr, "").Replace(vbLf, "")
                    ' Each entry has four pipe-separated, trimmed fields, and the first is
                    ' converted with CInt. A line with fewer fields or a non-numeric first field
                    ' throws and lands in the "Gathering update data failed!" handler.
                    newDat = Split(data(i), "|")
                    f(i) = New VersionData(CInt(newDat(0).Trim()), newDat(1).Trim(), newDat(2).Trim(), newDat(3).Trim())
                Next
                Dim launcherData As String()

                ' The last line holds, in order, the launcher version, the expected hash of the
                ' launcher zip and the expected hash of the extracted launcher file.
                launcherData = Split(data(data.Count - 1).Trim, "|")
                Dim launcherZipHash As String = launcherData(1).Trim
                Dim launcherExeHash As String = launcherData(2).Trim

                Dim ver As Version = New Version(launcherData(0).Trim)

                ' Any difference from this executable's ProductVersion, older or newer, is treated
                ' as a launcher update.
                If ver <> New Version(Application.ProductVersion) Then
                    If MessageBox.Show(Me, "There is a new launcher version! Click OK to start download...", "New Launcher Version Detected!", MessageBoxButtons.OK, MessageBoxIcon.Error) = Windows.Forms.DialogResult.OK Then
                        ' When CheckForLauncherUpdates returns, the lines below still mark the
                        ' launcher as needing a manual update and offer the download page.
                        CheckForLauncherUpdates(launcherZipHash, launcherExeHash)
                    End If

                    cpbMain.Text = "Launcher" & vbNewLine & "Requires" & vbNewLine & "Update"
                    Label1.Text = "Please download the new launcher manually first!"
                    cpbMain.Bar1.Value = 0
                    cpbMain.Bar2.Value = 0
                    finished = True
                    Button1.Enabled = True
                    tmrCheck.Enabled = False
                    ChangeLogo()
                    btnPlay.Text = "D/L New Launcher!"
                    WriteLog("Old launcher detected... Halting Launcher.")

                    If MessageBox.Show(Me, "File could not be downloaded or updated automatically. You must download the launcher manually. Click OK to open a web page to the file.", "New Launcher Version Detected!", MessageBoxButtons.OK, MessageBoxIcon.Error) = Windows.Forms.DialogResult.OK Then
                        System.Diagnostics.Process.Start("https://novaquest.example/download.php")
                    End If

                    Exit Sub
                End If
            Catch ex As Exception
                Label1.Text = "Gathering update data failed!"
                cpbMain.Bar1.Value = 0
                cpbMain.Bar2.Value = 0
                finished = True
                sizeUp = True
                tmrCheck.Enabled = False
                ChangeLogo()
                btnPlay.Text = "Cannot Launch!"
                WriteLog("Update failed gathering data", ex)
                sizeUp = True
                tmrSize.Enabled = True
                Exit Sub
            End Try

            ' Both counters feed MyExtractProgress. The handlers are attached once to the shared
            ' client, so each later DownloadFileAsync reports through them.
            totalFiles = 0
            totalCount = 0
            AddHandler client.DownloadFileCompleted, AddressOf DownloadFileCallback
            AddHandler client.DownloadProgressChanged, AddressOf DownloadProgressCallback

            Dim exeHash As String
            Try
                If File.Exists(CPath & "Nova Quest.exe") Then
                    Dim eInfoM As FileVersionInfo = FileVersionInfo.GetVersionInfo(CPath & "Nova Quest.exe")
                    Dim eVerDirect As New Version(eInfoM.ProductVersion)
                    exeHash = hash_generator(CPath & "Nova Quest.exe")
                    fo = eVerDirect
                Else
                    fo = New Version("0.0.0.0")
                    exeHash = String.Empty
                End If
            Catch
                fo = New Version("0.0.0.0")
                exeHash = String.Empty
            End Try

            ' The installed image set version is stored as text in Images\image.version. A missing
            ' file, or a value Version cannot parse, counts as 0.0.0.0.
            If File.Exists(CPath & "Images\image.version") Then
                reader = New StreamReader(CPath & "Images\image.version")
                vString = Replace(reader.ReadToEnd(), vbCrLf, "")
                reader.Close()
            Else
                vString = "0.0.0.0"
            End If

            Try
                fi = New Version(vString)
            Catch
                fi = New Version("0.0.0.0")
            End Try

            ' Counting stops at the first game entry that is not newer than the installed version,
            ' so the list must give game entries newest first. For example, entries 1.3, 1.2 and
            ' 1.1 against an installed 1.1 count 2.
            For Each ins As VersionData In f
                If ins.VType = 1 Then
                    If New Version(ins.Version) > fo Then
                        fileCount += 1
                        fileCountExe += 1
                    Else
                        Exit For
                    End If
                End If
            Next

            ' Same count for image entries (VType 0) against the image version. Entries of the
            ' other type are skipped without ending either loop.
            For Each ins As VersionData In f
                If ins.VType = 0 Then
                    If New Version(ins.Version) > fi Then
                        fileCountImg += 1
                        fileCount += 1
                    Else
                        Exit For
                    End If
                End If
            Next

            ' Nothing is pending, so both bars are filled, the play button is enabled and
            ' "Launcher OK." is appended to the log.
            If fileCount = 0 Then
                'We are up to Date
                cpbMain.Bar1.Value = cpbMain.Bar1.Maximum
                cpbMain.Bar2.Value = cpbMain.Bar2.Maximum
                btnPlay.Enabled = True
                Button1.Enabled = True
                btnPlay.Text = "Launch Game"
                btnPlay.Focus()

                Using okay As New StreamWriter(CPath & "Launcher.log", True)
                    okay.WriteLine("Launcher OK.")
                End Using

                Thread.Sleep(50)
                Application.DoEvents()

                ' The game starts here only when the box is checked, Shift is not held and
                ' CheckOnline reported the server as up. Otherwise the user presses the play
                ' button.
                If chkLaunch.Checked Then
                    If Control.ModifierKeys <> Keys.Shift Then
                        If onlineServer = 1 Then
                            Process.Start(CPath & "Nova Quest.exe")
                            ' The one-shot timer runs End on a pool thread after 250 ms. That
                            ' terminates the process even if closing the forms through
                            ' Application.Exit has not finished.
                            Dim stopper As New System.Threading.Timer(Sub()
                                                                          End
                                                                      End Sub, Nothing, 250, Threading.Timeout.Infinite)
                            Application.Exit()
                            Exit Sub
                        End If
                    End If
                End If

                Exit Sub
            Else
                Label1.Text = "Gathering data..."
                ' Grows the window, then pumps messages until tmrSize_Tick disables itself at
                ' sizeLarge, so the full progress area is shown before any work starts.
                sizeUp = True
                tmrSize.Enabled = True


                While tmrSize.Enabled
                    Application.DoEvents()
                End While

                tmrLogo.Enabled = True
                tTipHelp.SetToolTip(pBoxMain, "Updating client...")
                CheckIfRunningAndKill()

                Dim updateCountFinish As Integer = 0
                ' Each package contributes two progress steps: one after a verified download and
                ' one after extraction. For example, 3 pending updates give 6 steps, and the first
                ' step sets Bar1 to CInt(1 / 6 * 100) = 17.
                Dim updateCountMax As Integer = fileCount * 2

                cpbMain.Bar1.Maximum = 100
                cpbMain.Bar2.Maximum = 100


                btnPlay.Text = "Updating."

                ' Each pass recomputes the pending counts from the files on disk and installs the
                ' entry at index fileCount - 1. With two pending entries at indexes 0 and 1, index
                ' 1 is fetched first, and index 0 is fetched after the recount drops to one.
                While Not finished
                    downloaded = False
                    fileCount = 0
                    fileCountExe = 0
                    fileCountImg = 0
                    totalCount = 0
                    totalFiles = 0

                    Try
                        If File.Exists(CPath & "Nova Quest.exe") Then
                            Dim eInfoM As FileVersionInfo = FileVersionInfo.GetVersionInfo(CPath & "Nova Quest.exe")
                            Dim eVerDirect As New Version(eInfoM.ProductVersion)
                            exeHash = hash_generator(CPath & "Nova Quest.exe")
                            fo = eVerDirect
                        Else
                            fo = New Version("0.0.0.0")
                            exeHash = String.Empty
                        End If
                    Catch
                        fo = New Version("0.0.0.0")
                        exeHash = String.Empty
                    End Try


                    For Each ins As VersionData In f
                        If ins.VType = 1 Then
                            If New Version(ins.Version) > fo Then
                                fileCount += 1
                                fileCountExe += 1
                            Else
                                Exit For
                            End If
                        End If
                    Next

                    If File.Exists(CPath & "Images\image.version") Then
                        reader = New StreamReader(CPath & "Images\image.version")
                        vString = Replace(reader.ReadToEnd(), vbCrLf, "")
                        reader.Close()
                    Else
                        vString = "0.0.0.0"
                    End If

                    Try
                        fi = New Version(vString)
                    Catch
                        fi = New Version("0.0.0.0")
                    End Try

                    For Each ins As VersionData In f
                        If ins.VType = 0 Then
                            If New Version(ins.Version) > fi Then
                                fileCountImg += 1
                                fileCount += 1
                            Else
                                Exit For
                            End If
                        End If
                    Next

                    ' The recount reached zero. The window shrinks back to sizeSmall and the UI
                    ' shows up to date. If auto-launch is checked the game starts at once, and
                    ' this path does not look at the server state or the Shift key.
                    If fileCount = 0 Then
                        tmrCheck.Enabled = False
                        ChangeLogo()

                        Application.DoEvents()
                        btnPlay.Text = "Launch Game"
                        sizeUp = False
                        tmrSize.Enabled = True
                        btnPlay.Focus()
                        Label1.Text = "You are up to date!"
                        cpbMain.Text = Nothing
                        finished = True
                        cpbMain.Bar1.Value = cpbMain.Bar1.Maximum
                        cpbMain.Bar2.Value = cpbMain.Bar2.Maximum
                        Button1.Enabled = True
                        btnPlay.Enabled = True
                        tmrCheck.Enabled = False
                        ChangeLogo()

                        While tmrSize.Enabled
                            Application.DoEvents()
                        End While
                        Thread.Sleep(50)
                        Application.DoEvents()

                        If chkLaunch.Checked Then
                            Process.Start(CPath & "Nova Quest.exe")
                            Dim stopper As New System.Threading.Timer(Sub()
                                                                          End
                                                                      End Sub, Nothing, 250, Threading.Timeout.Infinite)
                            Application.Exit()
                            Exit Sub
                        End If
                    End If


                    If Not finished Then
                        cpbMain.Bar2.Value = 0
                        ' totalCountOld holds the previous pass's count (-1 before the first
                        ' pass). A pass that leaves the count unchanged ends with error (3)
                        ' instead of fetching the same package again.
                        If fileCount <> totalCountOld Then
                            pBoxMain.Image = My.Resources.EMLO
                            Label1.Text = fileCount & " update(s) remaining."
                            Application.DoEvents()

                            Try
                                Dim count As Integer = 0
                                ' Retry loop. Attempts 1 to 3 each download the package, and a
                                ' fourth entry aborts with the download error. The loop ends once
                                ' the zip's MD5 matches the entry's zip checksum.
                                Do
                                    downloaded = False
                                    count += 1
                                    If count >= 4 Then
                                        Label1.Text = "Error: File download failed, please try again later!"
                                        cpbMain.Bar1.Value = 0
                                        cpbMain.Bar2.Value = 0
                                        finished = True
                                        Button1.Enabled = True
                                        btnPlay.Text = "Cannot Launch!"
                                        tmrCheck.Enabled = False
                                        ChangeLogo()
                                        WriteLog("The file could not be download and verified with a valid checksum. This is most likely either due to the zip file being corrupt after download (Possibly AV block), or the actual update has an incorrect CRC check causing this issue.")
                                        Exit Sub
                                    End If

                                    ' Removing the previous zip means a download that writes
                                    ' nothing leaves no stale file to hash.
                                    If File.Exists(CPath & "package.zip") Then
                                        File.Delete(CPath & "package.zip")
                                    End If

                                    ' Game packages sit under the version folder on the host, and
                                    ' image packages under images/ followed by the version folder.
                                    If f(fileCount - 1).VType = 1 Then
                                        client.DownloadFileAsync(New Uri(domain & Trim(f(fileCount - 1).Version) & "/package.zip"), CPath & "package.zip")
                                    Else
                                        client.DownloadFileAsync(New Uri(domain & "images/" & Trim(f(fileCount - 1).Version) & "/package.zip"), CPath & "package.zip")
                                    End If

                                    ' Polls every 50 ms while pumping messages, so the progress
                                    ' callback can update the bars. DownloadFileCallback sets
                                    ' downloaded on every completion. A download that left no file
                                    ' hashes to an empty string and fails the comparison.
                                    Do
                                        Thread.Sleep(50)
                                        Application.DoEvents()
                                    Loop Until downloaded
                                Loop While hash_generator(CPath & "package.zip") <> f(fileCount - 1).CheckSumZip

                                updateCountFinish += 1
                                cpbMain.Bar1.Value = CInt((updateCountFinish / updateCountMax) * 100)

                                ' EXTRACT
                                Dim ZipToUnpack As String = CPath & "package.zip"
                                Dim TargetDir As String = CPath
                                Dim extractError As Exception = Nothing
                                Using zip1 As ZipFile = ZipFile.Read(ZipToUnpack)
                                    ' With InvokeErrorEvent, DotNetZip reports extraction problems
                                    ' through the ZipError event, which ZipErrorEvent handles.
                                    zip1.ZipErrorAction = ZipErrorAction.InvokeErrorEvent
                                    totalFiles = zip1.Count
                                    AddHandler zip1.ExtractProgress, AddressOf MyExtractProgress
                                    AddHandler zip1.ZipError, AddressOf ZipErrorEvent

                                    For Each entry As Ionic.Zip.ZipEntry In zip1
                                        Try
                                            totalCount += 1
                                            ' A file named after the entry with ".tmp" appended is
                                            ' deleted first, and the entry is then extracted over
                                            ' any existing file.
                                            If File.Exists(TargetDir & entry.FileName & ".tmp") Then
                                                File.Delete(TargetDir & entry.FileName & ".tmp")
                                            End If
                                            entry.Extract(TargetDir, ExtractExistingFileAction.OverwriteSilently)
                                        Catch ex As Exception
                                            ' Only the latest extraction exception is kept. It is
                                            ' rethrown after the zip is deleted, so it reaches the
                                            ' error (5) handler.
                                            extractError = ex
                                            WriteLog("We could not extract data. This could be due to an AV deleting the files, or simply the files could NOT be written. Try deleting your C:/ProgramData/Nova Quest/ files first (C:/ProgramData is a hidden folder!). If you have an AV program that blocks the file, please submit the false positive to the forums.", ex)
                                        End Try
                                    Next
                                    RemoveHandler zip1.ExtractProgress, AddressOf MyExtractProgress
                                    RemoveHandler zip1.ZipError, AddressOf ZipErrorEvent
                                End Using

                                ' EXTRACT
                                File.Delete(ZipToUnpack)

                                updateCountFinish += 1
                                cpbMain.Bar1.Value = CInt((updateCountFinish / updateCountMax) * 100)
                                Try
                                    ' Rethrowing here skips the executable swap and the version
                                    ' write, and jumps to the (5) handler below.
                                    If extractError IsNot Nothing Then Throw extractError
                                    ' A game package must yield a .tmp file beside the game
                                    ' executable whose MD5 matches the entry's exe checksum. Only
                                    ' then is the current executable deleted and the .tmp renamed
                                    ' into its place.
                                    If f(fileCount - 1).VType = 1 Then
                                        If hash_generator(CPath & "Nova Quest.tmp") <> f(fileCount - 1).CheckSumExe Then
                                            Label1.Text = "Error: Update is invalid, please try again later! (2)"
                                            cpbMain.Bar1.Value = 0
                                            cpbMain.Bar2.Value = 0
                                            Button1.Enabled = True
                                            finished = True
                                            btnPlay.Text = "Cannot Launch!"
                                            tmrCheck.Enabled = False
                                            ChangeLogo()
                                            If File.Exists(CPath & "Nova Quest.tmp") Then
                                                File.Delete(CPath & "Nova Quest.tmp")
                                            End If
                                            WriteLog("The actual EXE file checksum is invaild or does not exist.")
                                            Exit Sub
                                        End If
                                        File.Delete(CPath & "Nova Quest.exe")
                                        Rename(CPath & "Nova Quest.tmp", CPath & "Nova Quest.exe")
                                    Else
                                        ' For an image package, writing the entry's version to
                                        ' image.version makes the next recount treat it as
                                        ' installed.
                                        Dim writer As New StreamWriter(CPath & "Images\image.version")
                                        writer.Write(f(fileCount - 1).Version)
                                        writer.Close()
                                    End If

                                    Thread.Sleep(50)
                                    Application.DoEvents()

                                    If f(fileCount - 1).VType = 1 Then
                                        If fo = New Version("0.0.0.0") Then
                                            Try
                                                create_desktop_shortcut()
                                            Catch
                                            End Try
                                        End If
                                    End If

                                    ' GetFiles without a search option looks only at the top level
                                    ' of CPath. Failed deletes are ignored.
                                    For Each _file As String In Directory.GetFiles(CPath, "*.PendingOverwrite")
                                        Try
                                            File.Delete(_file)
                                        Catch
                                        End Try
                                    Next

                                    For Each _file2 As String In Directory.GetFiles(CPath, "*.tmp")
                                        Try
                                            File.Delete(_file2)
                                        Catch
                                        End Try
                                    Next

                                Catch ex As Exception
                                    Label1.Text = "Error: Update failed, please try again later! (5)"
                                    cpbMain.Bar1.Value = 0
                                    cpbMain.Bar2.Value = 0
                                    finished = True
                                    Button1.Enabled = True
                                    btnPlay.Text = "Cannot Launch!"
                                    tmrCheck.Enabled = False
                                    ChangeLogo()
                                    WriteLog("Unknown Error, but caught the exception.", ex)
                                    Exit Sub
                                End Try
                            Catch ex As Exception
                                Label1.Text = "Error: Update failed, please try again later! (1)"
                                cpbMain.Bar1.Value = 0
                                cpbMain.Bar2.Value = 0
                                finished = True
                                Button1.Enabled = True
                                tmrCheck.Enabled = False
                                ChangeLogo()
                                btnPlay.Text = "Cannot Launch!"
                                WriteLog("Unknown Error, but caught the exception.", ex)
                                Exit Sub
                            End Try
                            ' Records this pass's count for the comparison at the top of the next
                            ' pass.
                            totalCountOld = fileCount
                        Else

                            Label1.Text = "Error: Update failed, please try again later! (3)"
                            cpbMain.Bar1.Value = 0
                            cpbMain.Bar2.Value = 0
                            finished = True
                            Button1.Enabled = True
                            tmrCheck.Enabled = False
                            ChangeLogo()
                            WriteLog("We are most likely missing updates that don't exist. No general exception.")
                            btnPlay.Text = "Cannot Launch!"
                        End If
                    End If
                End While
            End If
        Catch ex As Exception
            ' Catches anything not handled above. It only sets the label and logs, and leaves the
            ' buttons and bars as they were.
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the launcher zip, extracts it into CPath and checks the extracted Launcher.tmp
    ''' against hashStringExe. If that matches, it swaps the file with the running executable and
    ''' restarts. It uses the same retry, progress and error handling as CheckForUpdates, with two
    ''' fixed progress steps.
    ''' </summary>
    Public Sub CheckForLauncherUpdates(hashStringZip As String, hashStringExe As String)
        Try
            Dim client = New WebClient()

            ' fileCountZip is reset to 0 each pass and the old count starts at -1, so the first
            ' pass takes the download branch. A second pass, if reached, takes the error (3)
            ' branch.
            Dim fileCountLauncherOLD As Integer = -1
            Dim fileCountZip As Integer = 0

            totalFiles = 0
            totalCount = 0
            AddHandler client.DownloadFileCompleted, AddressOf DownloadFileCallback
            AddHandler client.DownloadProgressChanged, AddressOf DownloadProgressCallback

            sizeUp = True
            tmrSize.Enabled = True


            While tmrSize.Enabled
                Application.DoEvents()
            End While

            tmrLogo.Enabled = True
            tTipHelp.SetToolTip(pBoxMain, "Updating launcher...")
            CheckIfRunningAndKillLauncher()

            Dim updateCountFinish As Integer = 0
            ' Two steps, a verified download and then extraction, which set Bar1 to 50 and then
            ' 100.
            Dim updateCountMax As Integer = 2

            cpbMain.Bar1.Maximum = 100
            cpbMain.Bar2.Maximum = 100


            btnPlay.Text = "Updating."

            While Not finished
                downloaded = False
                fileCountZip = 0
                totalCount = 0

                If Not finished Then
                    cpbMain.Bar2.Value = 0
                    If fileCountZip <> fileCountLauncherOLD Then
                        Label1.Text = fileCountZip & " update(s) remaining."
                        Application.DoEvents()

                        Try
                            Dim count As Integer = 0
                            Do
                                downloaded = False
                                count += 1
                                If count >= 4 Then
                                    Label1.Text = "Error: File download failed, please try again later!"
                                    cpbMain.Bar1.Value = 0
                                    cpbMain.Bar2.Value = 0
                                    finished = True
                                    Button1.Enabled = True
                                    btnPlay.Text = "Cannot Launch!"
                                    tmrCheck.Enabled = False
                                    ChangeLogo()
                                    WriteLog("The file could not be download and verified with a valid checksum. This is most likely either due to the zip file being corrupt after download (Possibly AV block), or the actual update has an incorrect CRC check causing this issue.")
                                    Exit Sub
                                End If

                                If File.Exists(CPath & "launcher.zip") Then
                                    File.Delete(CPath & "launcher.zip")
                                End If


                                ' The launcher zip has one fixed location, unlike game packages,
                                ' which sit in versioned folders.
                                client.DownloadFileAsync(New Uri(domain & "/launcher/Launcher.zip"), CPath & "launcher.zip")

                                Do
                                    Thread.Sleep(50)
                                    Application.DoEvents()
                                Loop Until downloaded
                            Loop While hash_generator(CPath & "launcher.zip") <> hashStringZip

                            updateCountFinish += 1
                            cpbMain.Bar1.Value = CInt((updateCountFinish / updateCountMax) * 100)

                            ' EXTRACT
                            Dim ZipToUnpack As String = CPath & "launcher.zip"
                            Dim TargetDir As String = CPath
                            Using zip1 As ZipFile = ZipFile.Read(ZipToUnpack)
                                zip1.ZipErrorAction = ZipErrorAction.InvokeErrorEvent
                                totalFiles = zip1.Count
                                AddHandler zip1.ExtractProgress, AddressOf MyExtractProgress
                                AddHandler zip1.ZipError, AddressOf ZipErrorEvent

                                For Each entry As ZipEntry In zip1
                                    Try
                                        totalCount += 1
                                        If File.Exists(TargetDir & entry.FileName & ".tmp") Then
                                            File.Delete(TargetDir & entry.FileName & ".tmp")
                                        End If
                                        entry.Extract(TargetDir, ExtractExistingFileAction.OverwriteSilently)
                                    Catch ex As Exception
                                        WriteLog("We could not extract data. This could be due to an AV deleting the files, or simply the files could NOT be written. Try deleting your C:/ProgramData/Nova Quest/ files first (C:/ProgramData is a hidden folder!). If you have an AV program that blocks the file, please submit the false positive to the forums.", ex)
                                    End Try
                                Next
                                RemoveHandler zip1.ExtractProgress, AddressOf MyExtractProgress
                                RemoveHandler zip1.ZipError, AddressOf ZipErrorEvent
                            End Using

                            ' EXTRACT
                            File.Delete(ZipToUnpack)

                            updateCountFinish += 1
                            cpbMain.Bar1.Value = CInt((updateCountFinish / updateCountMax) * 100)

                            Try
                                ' A mismatch, or a missing Launcher.tmp (which hashes to an empty
                                ' string), deletes the file and stops with error (2).
                                If hash_generator(CPath & "Launcher.tmp") <> hashStringExe Then
                                    Label1.Text = "Error: Update is invalid, please try again later! (2)"
                                    cpbMain.Bar1.Value = 0
                                    cpbMain.Bar2.Value = 0
                                    Button1.Enabled = True
                                    finished = True
                                    btnPlay.Text = "Cannot Launch!"
                                    tmrCheck.Enabled = False
                                    ChangeLogo()
                                    If File.Exists(CPath & "Launcher.tmp") Then
                                        File.Delete(CPath & "Launcher.tmp")
                                    End If
                                    WriteLog("The actual EXE file checksum is invaild or does not exist.")
                                    Exit Sub
                                End If

                                If File.Exists(CPath & "Launcher.old") Then
                                    File.Delete(CPath & "Launcher.old")
                                End If

                                ' The running executable is moved to Launcher.old in CPath, and
                                ' the new file is moved to the executable's path. AutoUpdate_Shown
                                ' deletes Launcher.old on a later start, after CheckForUpdates
                                ' returns.
                                Rename(Application.ExecutablePath, CPath & "Launcher.old")
                                Rename(CPath & "Launcher.tmp", Application.ExecutablePath)
                                ' Shrinks the window and waits for tmrSize_Tick to finish before
                                ' restarting.
                                sizeUp = False
                                tmrSize.Enabled = True

                                While tmrSize.Enabled
                                    Application.DoEvents()
                                End While

                                Thread.Sleep(50)
                                Application.DoEvents()

                                ' Starts the replaced executable, then this process ends through
                                ' the 250 ms End timer below.
                                Process.Start(Application.ExecutablePath)
                                Thread.Sleep(50)


                                Dim stopper As New System.Threading.Timer(Sub()
                                                                              End
                                                                          End Sub, Nothing, 250, Threading.Timeout.Infinite)
                                Application.Exit()
                            Catch ex As Exception
                                Label1.Text = "Error: Update failed, please try again later! (5)"
                                cpbMain.Bar1.Value = 0
                                cpbMain.Bar2.Value = 0
                                finished = True
                                Button1.Enabled = True
                                btnPlay.Text = "Cannot Launch!"
                                tmrCheck.Enabled = False
                                ChangeLogo()
                                WriteLog("Unknown Error, but caught the exception.", ex)
                                Exit Sub
                            End Try
                        Catch ex As Exception
                            Label1.Text = "Error: Update failed, please try again later! (1)"
                            cpbMain.Bar1.Value = 0
                            cpbMain.Bar2.Value = 0
                            finished = True
                            Button1.Enabled = True
                            tmrCheck.Enabled = False
                            ChangeLogo()
                            btnPlay.Text = "Cannot Launch!"
                            WriteLog("Unknown Error, but caught the exception.", ex)
                            Exit Sub
                        End Try
                        fileCountLauncherOLD = fileCountZip
                    Else

                        Label1.Text = "Error: Update failed, please try again later! (3)"
                        cpbMain.Bar1.Value = 0
                        cpbMain.Bar2.Value = 0
                        finished = True
                        Button1.Enabled = True
                        tmrCheck.Enabled = False
                        ChangeLogo()
                        WriteLog("We are most likely missing updates that don't exist. No general exception.")
                        btnPlay.Text = "Cannot Launch!"
                    End If
                End If
            End While
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows error (4), empties both bars and logs the event arguments. It does not set finished,
    ''' and the extraction loop goes on to the next entry.
    ''' </summary>
    Private Sub ZipErrorEvent(ByVal sender As Object, ByVal zee As ZipErrorEventArgs)
        Label1.Text = "Error: Update failed, please try again later! (4)"
        cpbMain.Bar1.Value = 0
        Button1.Enabled = True
        cpbMain.Bar2.Value = 0
        btnPlay.Text = "Cannot Launch!"
        tmrCheck.Enabled = False
        ChangeLogo()
        WriteLog("Zip error.", zee)
    End Sub

    ''' <summary>
    ''' Uses the per-entry counter rather than the event arguments. For example, entry 3 of 8 gives
    ''' CInt(37.5) = 38, because CInt rounds halves to the even number.
    ''' </summary>
    Private Sub MyExtractProgress(ByVal sender As Object, ByVal e As Ionic.Zip.ExtractProgressEventArgs)
        Try
            ' Before any entry is counted, or for an empty zip, the bar is shown full.
            If totalFiles > 0 And totalCount > 0 Then
                cpbMain.Text = "Extracting" & vbNewLine & totalCount & vbNewLine & totalFiles
                cpbMain.Bar2.Value = CInt((totalCount / totalFiles) * 100)
            Else
                cpbMain.Bar2.Value = 100
            End If
            Application.DoEvents()
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' DPISize is the factor from the current DPI back to 96; at 144 DPI it is 0.667. A failure
    ''' only shows a message and leaves both values unchanged.
    ''' </summary>
    Private Sub DPISetup()
        ' Determines the DPI the font is displayed to.
        Try
            Using graphicsObject = CreateGraphics()
                DPIValue = graphicsObject.DpiX
            End Using
            DPISize = 96 / DPIValue
        Catch
            MessageBox.Show(Me, "Could not get DPI settings.")
        End Try
    End Sub

    ''' <summary>
    ''' Shows bytes received over total bytes in the ring text, formatted by FormatBytes as values
    ''' such as "1.43 MB", and the percentage on the second bar.
    ''' </summary>
    Private Sub DownloadProgressCallback(sender As Object, e As DownloadProgressChangedEventArgs)
        Try
            cpbMain.Text = "Downloading" & vbNewLine & FormatBytes(e.BytesReceived) & vbNewLine & FormatBytes(e.TotalBytesToReceive)
            cpbMain.Bar2.Value = e.ProgressPercentage
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only signals completion. The error and cancellation state in e is not read, so checking the
    ''' download is left to the hash comparison in the polling loops.
    ''' </summary>
    Private Sub DownloadFileCallback(sender As Object, e As AsyncCompletedEventArgs)
        downloaded = True
    End Sub

    ''' <summary>
    ''' Deletes *.PendingOverwrite files from the top level of CPath, ignoring failures, then closes
    ''' the forms and ends the process after 250 ms.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        For Each _file As String In Directory.GetFiles(CPath, "*.PendingOverwrite")
            Try
                File.Delete(_file)
            Catch
            End Try
        Next

        Dim stopper As New System.Threading.Timer(Sub()
                                                      End
                                                  End Sub, Nothing, 250, Threading.Timeout.Infinite)
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Applies the font family to the form's direct controls and to their direct children, passing
    ''' each to the Control overload. That overload changes only the control it is given.
    ''' </summary>
    Public Sub ChangeFontName(aForm As Form, aFont As FontFamily)
        Try
            If aForm.HasChildren Then
                For Each innerControl As Control In aForm.Controls
                    If innerControl.HasChildren Then
                        For Each child As Control In innerControl.Controls
                            ChangeFontName(child, aFont)
                        Next
                    End If
                    ChangeFontName(innerControl, aFont)
                Next
            End If
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the size, style, unit, GDI charset and vertical flag, and changes only the family.
    ''' Controls named rtbMain and txtInput are skipped, and a font that cannot be built leaves the
    ''' control unchanged.
    ''' </summary>
    Public Sub ChangeFontName(aControl As Control, aFont As FontFamily)
        Try
            If aControl.Name <> "rtbMain" And aControl.Name <> "txtInput" Then
                Try
                    aControl.Font = New Font(aFont, aControl.Font.Size, aControl.Font.Style, aControl.Font.Unit, aControl.Font.GdiCharSet, aControl.Font.GdiVerticalFont)
                Catch
                End Try
            End If
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the WScript.Shell COM object through late binding to write a desktop shortcut to
    ''' Launcher.exe in the start folder, with that folder as working directory. CheckForUpdates
    ''' calls it after a first game install.
    ''' </summary>
    Public Sub create_desktop_shortcut()
        Try
            Dim oShell As Object
            oShell = CreateObject("WScript.Shell")
            Dim sLinkFile As String
            Dim oLink As Object

            oShell = CreateObject("WScript.Shell")
            sLinkFile = oShell.SpecialFolders("Desktop") & "\Nova Quest - Launcher.lnk"
            oLink = oShell.CreateShortcut(sLinkFile)
            oLink.TargetPath = oShell.ExpandEnvironmentStrings(Application.StartupPath & "\Launcher.exe")
            oLink.WorkingDirectory = oShell.ExpandEnvironmentStrings(Application.StartupPath)
            oLink.WindowStyle = 4 'SW_SHOWNOACTIVE
            oLink.Save()
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same shortcut technique, written to eol.lnk in CPath. The old file is deleted first, so each
    ''' start writes it afresh.
    ''' </summary>
    Public Sub create_self_shortcut()
        Try
            If File.Exists(CPath & "eol.lnk") Then
                File.Delete(CPath & "eol.lnk")
            End If
            Dim oShell As Object
            oShell = CreateObject("WScript.Shell")
            Dim sLinkFile As String
            Dim oLink As Object


            oShell = CreateObject("WScript.Shell")
            sLinkFile = CPath & "eol.lnk"
            oLink = oShell.CreateShortcut(sLinkFile)
            oLink.TargetPath = oShell.ExpandEnvironmentStrings(Application.StartupPath & "\Launcher.exe")
            oLink.WorkingDirectory = oShell.ExpandEnvironmentStrings(Application.StartupPath)
            oLink.WindowStyle = 4 'SW_SHOWNOACTIVE
            oLink.Save()

        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the startup sequence once the window is shown: folders, shortcut, framework check,
    ''' server status, then the update check. The update check may end the process.
    ''' </summary>
    Private Sub AutoUpdate_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Mono raises Shown inside the Visible = True that fixperm and fixicons set before End; Windows
        ' raises it later, from the message loop.
        If Not constructed Then Exit Sub
        Try
            Application.DoEvents()
            SuspendLayout()

            CreateDirectory(CPath)
            CreateDirectory(InstallDir)

            Try
                create_self_shortcut()
            Catch

            End Try

            Get45PlusFromRegistry()


            ' Both buttons stay disabled until a branch in CheckForUpdates enables them again.
            Button1.Enabled = False
            btnPlay.Enabled = False
            badpage = False

            Application.DoEvents()

            ' The server state must be known before CheckForUpdates, because its first up-to-date
            ' path auto-launches only when the state is 1.
            CheckOnline()

            Application.DoEvents()
            CheckForUpdates()
            Application.DoEvents()
            ' Removes the executable set aside by a previous launcher swap in
            ' CheckForLauncherUpdates.
            If File.Exists(CPath & "Launcher.old") Then
                File.Delete(CPath & "Launcher.old")
            End If

            ResumeLayout()
            Application.DoEvents()
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any failure (network, HTTP status, reading the body) sets -1. A first line other than "1"
    ''' sets 0. ChangeLogo then shows the result.
    ''' </summary>
    Private Sub CheckOnline()
        Try
            Dim LSresponse As HttpWebResponse = DirectCast(WebRequest.Create(uptimeFile).GetResponse(), HttpWebResponse)
            Dim LSreader As New StreamReader(LSresponse.GetResponseStream())
            Dim LSdata As String() = LSreader.ReadToEnd().Split(ControlChars.Cr)
            LSreader.Close()
            If LSdata(0) = "1" Then
                onlineServer = 1
            Else
                onlineServer = 0
            End If
        Catch ex As Exception
            onlineServer = -1
        End Try
        ChangeLogo()
    End Sub

    ''' <summary>
    ''' Also stops tmrLogo, so calling it ends the updating animation and sets the status image in
    ''' its place.
    ''' </summary>
    Public Sub ChangeLogo()
        Try
            tmrLogo.Enabled = False

            If onlineServer = 1 Then
                Label5.Visible = False
                pBoxMain.Image = My.Resources.EML
                tTipHelp.SetToolTip(pBoxMain, "Server is up and accepting connections.")
            ElseIf onlineServer = -1 Then
                Label5.Visible = False
                pBoxMain.Image = My.Resources.EMLO
                tTipHelp.SetToolTip(pBoxMain, "Server status is unknown!")
            Else
                Label5.Visible = True
                pBoxMain.Image = My.Resources.EMLo2
                tTipHelp.SetToolTip(pBoxMain, "Server is down!")
            End If
        Catch ex As Exception
            Label5.Visible = False
            pBoxMain.Image = My.Resources.EMLO
            tTipHelp.SetToolTip(pBoxMain, "Server status is unknown!")
        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Reads the framework Release value from the 32-bit registry view. A missing key, a missing
    ''' value or a value below the threshold shows the error, and OK opens the download page.
    ''' </summary>
    Public Shared Sub Get45PlusFromRegistry()
        Try
            Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
                Dim releaseKey As Int32 = 0
                ' GetValue returns Nothing for an absent value, and this check keeps CInt from
                ' seeing it, so releaseKey stays 0.
                If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                    releaseKey = CheckFor452PlusVersion(CInt(ndpKey.GetValue("Release")))
                End If
                If releaseKey = 0 Then
                    If MessageBox.Show(My.Forms.AutoUpdate, "You do NOT have .NET Framework 4.5.2 or greater installed. This is required! The program will now exit.", ".NET Framework 4.5.2", MessageBoxButtons.OK, MessageBoxIcon.Error) = Windows.Forms.DialogResult.OK Then
                        System.Diagnostics.Process.Start("https://www.microsoft.com/en-us/download/details.aspx?id=42643")
                    End If
                End If
            End Using
        Catch
            If MessageBox.Show(My.Forms.AutoUpdate, "You do NOT have .NET Framework 4.5.2 or greater installed. This is required! The program will now exit.", ".NET Framework 4.5.2", MessageBoxButtons.OK, MessageBoxIcon.Error) = Windows.Forms.DialogResult.OK Then
                System.Diagnostics.Process.Start("https://www.microsoft.com/en-us/download/details.aspx?id=42643")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 for release values at or above 379893, and 0 below. For example, 378389 gives 0.
    ''' </summary>
    Private Shared Function CheckFor452PlusVersion(releaseKey As Integer) As Integer
        If releaseKey >= 379893 Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Advances the button's three-step dot animation when its text exactly matches one of the six
    ''' fixed strings, leading spaces included. Any other text, such as "Launch Game", is left
    ''' alone.
    ''' </summary>
    Private Sub tmrCheck_Tick(sender As Object, e As EventArgs) Handles tmrCheck.Tick
        Try
            If btnPlay.Text = "Checking Updates." Then
                btnPlay.Text = " Checking Updates.."
            ElseIf btnPlay.Text = " Checking Updates.." Then
                btnPlay.Text = "  Checking Updates..."
            ElseIf btnPlay.Text = "  Checking Updates..." Then
                btnPlay.Text = "Checking Updates."
            ElseIf btnPlay.Text = "Updating." Then
                btnPlay.Text = " Updating.."
            ElseIf btnPlay.Text = " Updating.." Then
                btnPlay.Text = "  Updating..."
            ElseIf btnPlay.Text = "  Updating..." Then
                btnPlay.Text = "Updating."
            End If

            ' Alternates the log button between two images on each tick.
            If logHighlighted Then
                btnLog.Image = My.Resources.Log2
                logHighlighted = False
            Else
                btnLog.Image = My.Resources.Log1
                logHighlighted = True
            End If
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the game executable from CPath and ends the launcher after 250 ms. If the start
    ''' throws, the error is shown and the launcher stays open.
    ''' </summary>
    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        Try
            Process.Start(CPath & "Nova Quest.exe")
            Dim stopper As New System.Threading.Timer(Sub()
                                                          End
                                                      End Sub, Nothing, 250, Threading.Timeout.Infinite)
            Application.Exit()
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the height 4 pixels per tick toward the target and disables the timer once it gets
    ''' there; the waiting loops in both update routines depend on that. Growing from 248 takes 47
    ''' resizes, ending at 436, because the test is Height &lt; sizeLarge.
    ''' </summary>
    Private Sub tmrSize_Tick(sender As Object, e As EventArgs) Handles tmrSize.Tick
        Try
            If sizeUp Then
                If Me.Height < sizeLarge Then
                    SetBounds(Me.Left, Me.Top, Me.Width, Me.Height + 4)
                Else
                    tmrSize.Enabled = False
                End If
            Else
                If Me.Height > sizeSmall Then
                    SetBounds(Me.Left, Me.Top, Me.Width, Me.Height - 4)
                Else
                    tmrSize.Enabled = False
                End If
            End If
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
            Exit Sub
        End Try

        ' Refresh repaints the window, which reruns AutoUpdate_Paint and rebuilds the region for
        ' the new height.
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the file's MD5 as 32 lowercase hex characters, or an empty string when the file
    ''' cannot be opened or read. The checksum comparisons in both update routines use this value.
    ''' </summary>
    Public Function hash_generator(file_name As String) As String
        Try
            Dim hasher As MD5 = MD5.Create()
            ' Compute the hash of the fileStream.
            Using stream As FileStream = File.OpenRead(file_name)
                Return ByteArrayToHex(hasher.ComputeHash(stream))
            End Using
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte and lowercases the result at the end. For example,
    ''' bytes 0A FF give "0aff".
    ''' </summary>
    Function ByteArrayToHex(array As Byte()) As String
        Try
            Dim st As String = ""
            For i As Integer = 0 To array.Length - 1
                st += array(i).ToString("X2")
            Next
            Return st.ToLower()
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Saves the state as the text of a Boolean under Startup/AutoLaunch, where CheckForUpdates
    ''' reads it on the next start.
    ''' </summary>
    Private Sub chkLaunch_CheckedChanged(sender As Object, e As EventArgs) Handles chkLaunch.CheckedChanged
        DBWrite(InstallDir & "Important.dat", "Startup", "AutoLaunch", CStr(chkLaunch.Checked))
        If chkLaunch.Checked Then
            If started Then
                MsgBox("Note: You can hold down shift while starting the launcher to disable auto launch", vbSystemModal)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the smallest unit whose bound of 999 units is not exceeded. For example, 1000 bytes
    ''' becomes "0.98 KB" and 1,500,000 bytes becomes "1.43 MB".
    ''' </summary>
    Private Function FormatBytes(num_bytes As Double) As String
        Const KB As Double = 1024
        Const MB As Double = KB * 1024
        Const GB As Double = MB * 1024
        Const TB As Double = GB * 1024
        Const PB As Double = TB * 1024
        Const EB As Double = PB * 1024
        Const ZB As Double = EB * 1024
        Const YB As Double = ZB * 1024

        Try
            If num_bytes <= 999 Then
                Return Format(num_bytes, "0") & " bytes"
            ElseIf num_bytes <= (999 * KB) Then
                Return ThreeNonZeroDigits(num_bytes / KB) & " KB"
            ElseIf num_bytes <= (999 * MB) Then
                Return ThreeNonZeroDigits(num_bytes / MB) & " MB"
            ElseIf num_bytes <= (999 * GB) Then
                Return ThreeNonZeroDigits(num_bytes / GB) & " GB"
            ElseIf num_bytes <= (999 * TB) Then
                Return ThreeNonZeroDigits(num_bytes / TB) & " TB"
            ElseIf num_bytes <= (999 * PB) Then
                Return ThreeNonZeroDigits(num_bytes / PB) & " PB"
            ElseIf num_bytes <= (999 * EB) Then
                Return ThreeNonZeroDigits(num_bytes / EB) & " EB"
            ElseIf num_bytes <= (999 * ZB) Then
                Return ThreeNonZeroDigits(num_bytes / ZB) & " ZB"
            Else
                Return ThreeNonZeroDigits(num_bytes / YB) & " YB"
            End If
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
        Return ""
    End Function

    ' Display the number with between 3 and 5 digtis.
    Private Function ThreeNonZeroDigits(value As Double) As String
        Try
            ' CInt rounds halves to even, so 100.5 shows as "100" and 123.6 as "124".
            If value >= 100 Then
                ' No digits after the decimal.
                Return Format(CInt(value))
            ElseIf value >= 10 Then
                ' One digit after the decimal.
                Return Format(value, "0.0")
            Else
                ' Two digits after the decimal.
                Return Format(value, "0.00")
            End If
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Stops both timers once the form has closed, so no further tick touches its controls.
    ''' </summary>
    Private Sub MeClose(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        tmrCheck.Enabled = False
        tmrSize.Enabled = False
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Opens the log with the program associated with its extension.
    ''' </summary>
    Private Sub btnLog_Click(sender As Object, e As EventArgs) Handles btnLog.Click
        Process.Start(CPath & "Launcher.log")
    End Sub

    ''' <summary>
    ''' Sets the taskbar identity, reads the install paths, handles the two maintenance arguments
    ''' and starts a fresh log.
    ''' </summary>
    Private Sub SetupStartup()
        Try
            Try
                SetCurrentProcessExplicitAppUserModelID("Nova_Quest_Application")
            Catch
            End Try

            Dim args() As String
            args = Environment.GetCommandLineArgs()
            ' InstallDir is fixed under the common application data folder. CPath comes from the
            ' Path/Dir entry in Important.dat, defaults to a folder under the same root, and
            ' always gets a trailing backslash.
            InstallDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Nova Quest - InstallDir\"
            CPath = DBRead(InstallDir & "Important.dat", "Path", "Dir", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Nova Quest") & "\"
            CreateDirectory(CPath)
            CreateDirectory(InstallDir)

            For Each s As String In args
                ' "fixperm" calls GrantAccess on CPath, InstallDir, every folder and file under
                ' CPath, and every file under InstallDir, ignoring per-item failures. End then
                ' terminates the process, so the constructor never finishes.
                If s = "fixperm" Then
                    Me.Visible = True
                    GrantAccess(CPath)
                    GrantAccess(InstallDir)
                    Dim di As New IO.DirectoryInfo(CPath)
                    Dim diar1 As IO.DirectoryInfo() = di.GetDirectories("*.*", SearchOption.AllDirectories)
                    Dim dra As IO.DirectoryInfo
                    Dim fi As IO.FileInfo
                    For Each dra In diar1
                        Try
                            GrantAccess(dra.FullName)
                        Catch
                        End Try
                    Next
                    Dim fiar1 As IO.FileInfo() = di.GetFiles("*.*", SearchOption.AllDirectories)
                    For Each fi In fiar1
                        Try
                            GrantAccess(fi.FullName)
                        Catch
                        End Try
                    Next

                    di = New IO.DirectoryInfo(InstallDir)
                    Dim fiar2 As IO.FileInfo() = di.GetFiles("*.*", SearchOption.AllDirectories)
                    For Each fi In fiar2
                        Try
                            GrantAccess(fi.FullName)
                        Catch
                        End Try
                    Next
                    End
                ElseIf s = "fixicons" Then
                    Me.Visible = True
                    ' "fixicons" deletes IconCache.db from the user's local AppData through cmd,
                    ' waits for that to finish, then ends the process.
                    Shell("cmd /c "" CD /d %userprofile%\AppData\Local & DEL IconCache.db /a""", AppWinStyle.MinimizedNoFocus, True)
                    End
                End If
            Next

        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
            Exit Sub
        End Try


        Try
            ' Opening with append set to False truncates the log, so it holds only this run. Later
            ' writes in CheckForUpdates append to it.
            Using reset As StreamWriter = New StreamWriter(CPath & "Launcher.log", False)
                reset.WriteLine("Started launcher...")
            End Using
        Catch ex As Exception
            Label1.Text = "Error: Unknown Error"
            WriteLog("Unknown Error, but caught the exception.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the news browser after a page loads, unless webBrowser2_Navigating flagged an outside
    ''' link.
    ''' </summary>
    Private Sub Doc_Complete(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser2.DocumentCompleted
        If Not badpage Then
            WebBrowser2.Visible = True
            Label4.Visible = False
            Label4.Text = ""
        Else
            WebBrowser2.Visible = False
            Label4.Visible = True
            Label4.Text = "Failed to load news."
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Process.Start("https://novaquest.example")
    End Sub

    ''' <summary>
    ''' Lets the first navigation through and cancels every later one. Links starting with the
    ''' site's own address, over http or https, open in the default browser; any other link sets
    ''' badpage.
    ''' </summary>
    Private Sub webBrowser2_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebBrowser2.Navigating
        If Not willNavigate Then
            willNavigate = True
            Return
        End If

        e.Cancel = True

        If (e.Url.ToString().ToLower().StartsWith("http://novaquest.example")) OrElse (e.Url.ToString().ToLower().StartsWith("https://novaquest.example")) Then
            badpage = False
            Process.Start(New ProcessStartInfo() With {
                .FileName = e.Url.ToString()
            })
        Else
            badpage = True
        End If
    End Sub

    ''' <summary>
    ''' Shows three images and then a fourth, holding the fourth for one extra tick at step 4 before
    ''' starting over. ChangeLogo stops this timer and sets the final image.
    ''' </summary>
    Private Sub tmrLogo_Tick(sender As Object, e As EventArgs) Handles tmrLogo.Tick
        If logo = 0 Then
            pBoxMain.Image = My.Resources.EML1
            logo = 1
        ElseIf logo = 1 Then
            pBoxMain.Image = My.Resources.EML2
            logo = 2
        ElseIf logo = 2 Then
            pBoxMain.Image = My.Resources.EML3
            logo = 3
        ElseIf logo = 3 Then
            pBoxMain.Image = My.Resources.EMLO
            logo = 4
        ElseIf logo = 4 Then
            logo = 0
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Static keeps loaded across calls, so the body runs at most once per process.
    ''' </summary>
    Private Sub AutoUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Changing ShowInTaskbar recreates the handle, and Mono raises Load again for the new one.
        Static loaded As Boolean
        If loaded Then Return
        loaded = True
        Me.Focus()
        Me.Show()
        Me.ShowInTaskbar = False
        Me.ShowInTaskbar = True
    End Sub

    ''' <summary>
    ''' Button1 is enabled by the offline branch, both up-to-date branches and most error branches
    ''' of the update routines.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Config.ShowDialog()
    End Sub
End Class
