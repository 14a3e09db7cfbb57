''' <summary>
''' Settings form for relocating the data folder held in CPath, opening that folder, and relaunching
''' this executable elevated with the "fixperm" or "fixicons" argument. A folder move hides this
''' form behind the Loading form and moves the items when the drive letter matches, or copies them
''' otherwise. On failure it puts them back and removes the target. On success it saves the new path
''' to Important.dat and then deletes the old folder. Each elevated relaunch blocks until the child
''' process exits.
''' </summary>
Public Class Config

    ''' <summary>
    ''' Win32 SendMessage import, used only in Config_Load to put the elevation shield on buttons.
    ''' </summary>
    Public Declare Auto Function SendMessage Lib "user32" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As Int32, ByVal lParam As IntPtr) As Int32
    Const BCM_SETSHIELD As UInt32 = 5644

    Public Sub New()
        MyBase.New()
        ' Layout stays suspended through InitializeComponent and both DPI scaling passes, so the
        ' controls lay out once at ResumeLayout.
        Me.SuspendLayout()
        Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        ' This call is required by the designer.
        InitializeComponent()
        ' Scaling must follow InitializeComponent, because the controls only exist after it.
        GlobalFunctions.ScaleDPI(Me)
        GlobalFunctions.ScaleDPIFont(Me)
        Me.ResumeLayout()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub btnChangePath_Click(sender As Object, e As EventArgs) Handles btnChangePath.Click
        Dim res = FolderBrowserDialog.ShowDialog()
        If (res = DialogResult.OK) Then
            ' This call runs before the directory checks below, so it still happens when the
            ' chosen folder is then rejected.
            CheckIfRunningAndKill()
            ' The trailing separator is kept in CPath and in the saved value, for example D:\Data
            ' becomes D:\Data\.
            Dim newdir As String = FolderBrowserDialog.SelectedPath + "\"
            If Not IO.Directory.Exists(newdir) Then
                MessageBox.Show("Directory must exist!")
                Return
            End If
            Me.Visible = False
            CenterFormShow(Me, Loading)
            ' Lets the Loading form paint before the blocking file work starts.
            Application.DoEvents()

            ' Only an empty target is accepted, so deleting newdir recursively during rollback
            ' removes only the items this method put there.
            If (IO.Directory.GetFileSystemEntries(newdir).Length > 0) Then
                MessageBox.Show("The selected directory MUST be empty!")
                Loading.Close()
                Me.Visible = True
                Return
            End If

            ' Compares drive letters case-insensitively: "c:\new\" against "C:\old\" takes the
            ' move branch, while "D:\new\" against "C:\old\" copies.
            If newdir.Substring(0, 1).ToLower = CPath.Substring(0, 1).ToLower Then
                Try
                    MoveAllItems(CPath, newdir)
                Catch ex As Exception
                    ' Rollback errors are swallowed, so the message, the log entry and restoring
                    ' the form always run.
                    Try
                        MoveAllItems(newdir, CPath)
                        IO.Directory.Delete(newdir, True)
                    Catch
                    End Try
                    MessageBox.Show("Could not copy directory over! Make sure you do not have any files open!")
                    WriteLog("Could not copy directory over.", ex)
                    Loading.Close()
                    Me.Visible = True
                    Return
                End Try
            Else
                Try
                    CopyAllItems(CPath, newdir)
                Catch ex As Exception
                    Try
                        CopyAllItems(newdir, CPath)
                        IO.Directory.Delete(newdir, True)
                    Catch
                    End Try
                    MessageBox.Show("Could not copy directory over! Make sure you do not have any files open!")
                    WriteLog("Could not copy directory over.", ex)
                    Loading.Close()
                    Me.Visible = True
                    Return
                End Try
            End If

            ' The old path is kept so it can be deleted after the new one is stored and granted
            ' access.
            Dim oldpath As String = CPath
            CPath = newdir
            DBWrite(InstallDir + "Important.dat", "Path", "Dir", newdir)
            GrantAccess(CPath)
            FolderBrowserDialog.SelectedPath = CPath

            Try
                ' The old folder is deleted last, so a failure here leaves the data intact in the
                ' new location.
                IO.Directory.Delete(oldpath, True)
            Catch
                MessageBox.Show("Could not delete old directory! You will have to do this manually! Old folder is located at: " + oldpath)
            End Try

            Loading.Close()
            Me.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' The "runas" verb needs UseShellExecute set to True. A declined elevation prompt throws,
    ''' which is caught, so the form still comes back.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Visible = False
        CenterFormShow(Me, Loading)
        Try
            Dim procStartInfo As ProcessStartInfo = New ProcessStartInfo()
            procStartInfo.UseShellExecute = True
            procStartInfo.FileName = Application.ExecutablePath
            procStartInfo.Arguments = "fixperm"
            procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            procStartInfo.Verb = "runas"
            Using fixer As Process = Process.Start(procStartInfo)
                ' Blocks the UI thread until the elevated child process exits.
                fixer.WaitForExit()
            End Using
        Catch
        End Try
        Loading.Close()
        Me.Visible = True
        MessageBox.Show(Me, "If you require an update, please try restarting the Launcher now to reattempt the download!")
    End Sub

    Private Sub Config_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FolderBrowserDialog.SelectedPath = CPath
        Try
            ' An lParam of 1 turns the shield on, marking the two buttons that request elevation.
            SendMessage(Button1.Handle, BCM_SETSHIELD, 0, New IntPtr(&H1))
            SendMessage(btnFixIcons.Handle, BCM_SETSHIELD, 0, New IntPtr(&H1))
        Catch
        End Try
    End Sub

    Private Sub OpenFolder_Click(sender As Object, e As EventArgs) Handles btnOpenFolder.Click
        ' The null-conditional call covers Process.Start returning Nothing when no new process is
        ' created.
        Process.Start(CPath)?.Dispose()
    End Sub

    ''' <summary>
    ''' Same elevated relaunch as Button1_Click, but with the "fixicons" argument.
    ''' </summary>
    Private Sub btnFixIcons_Click(sender As Object, e As EventArgs) Handles btnFixIcons.Click
        Me.Visible = False
        CenterFormShow(Me, Loading)
        Try
            Dim procStartInfo As ProcessStartInfo = New ProcessStartInfo()
            procStartInfo.UseShellExecute = True
            procStartInfo.FileName = Application.ExecutablePath
            procStartInfo.Arguments = "fixicons"
            procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            procStartInfo.Verb = "runas"
            Using fixer As Process = Process.Start(procStartInfo)
                fixer.WaitForExit()
            End Using
        Catch
        End Try
        Loading.Close()
        Me.Visible = True
        MessageBox.Show(Me, "You require a reboot for the icons to refresh!")
    End Sub
End Class
