Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports Ionic.Zip

''' <summary>
''' Shared helpers for forms and files: DPI scaling of forms and fonts, moving and copying folder
''' trees, appending to a log file, creating folders with extra access rules, centring owned forms,
''' ending processes by name, and reading and writing INI-style settings. DBRead and DBWrite hold a
''' shared lock and go through the managed profile functions. Those functions read the whole file
''' and find the key with FindProfileKey, and a write rewrites the whole file. The DPI helpers act
''' only when DPISize is not 1.
''' </summary>
Module GlobalFunctions
#Region "Public Variables"
    ''' <summary>
    ''' WriteLog appends the file name straight onto this prefix, so it needs a trailing separator.
    ''' </summary>
    Public CPath As String
    Public InstallDir As String
    Public Property DPISize As Single
    ''' <summary>
    ''' ScaleDPIFont multiplies each font size by 96 and divides it by this value.
    ''' </summary>
    Public Property DPIValue As Single
    Public Processes() As Process
#End Region

#Region "Private Variables"
    ' Managed INI read and write with the kernel32 names and parameters, so DBRead and DBWrite work
    ' where kernel32 is not to be had: sections and keys match without case, values are trimmed.
    Private Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim lines As String() = If(File.Exists(lpFileName), File.ReadAllLines(lpFileName), New String() {})
        Dim index As Integer = FindProfileKey(lines, lpApplicationName, lpKeyName, 0)
        ' Takes everything after the first equals sign, so 'Path=a=b' yields 'a=b'; a missing key
        ' keeps the caller's default.
        If index >= 0 Then lpDefault = lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim()
        ' Caps the result at nSize - 1 characters; DBRead passes 20000, so at most 19999.
        lpReturnedString.Append(Left(lpDefault, nSize - 1))
        Return lpReturnedString.Length
    End Function

    Private Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines As New List(Of String)(If(File.Exists(lpFileName), File.ReadAllLines(lpFileName), New String() {}))
        Dim sectionEnd As Integer
        Dim index As Integer = FindProfileKey(lines.ToArray(), lpApplicationName, lpKeyName, sectionEnd)
        If index >= 0 Then
            ' An existing key is replaced in place, spelled as passed in rather than as it was in
            ' the file.
            lines(index) = lpKeyName & "=" & lpString
        Else
            ' With no such section, a header is appended at the end of the file and the key goes
            ' right after it.
            If sectionEnd < 0 Then
                lines.Add("[" & lpApplicationName & "]")
                sectionEnd = lines.Count
            End If
            lines.Insert(sectionEnd, lpKeyName & "=" & lpString)
        End If
        File.WriteAllLines(lpFileName, lines)
        Return 1
    End Function

    ' The line of the key in the section, or -1; sectionEnd is the line after the section's last entry, or -1.
    Private Function FindProfileKey(lines As String(), section As String, key As String, ByRef sectionEnd As Integer) As Integer
        Dim current As String = Nothing
        sectionEnd = -1
        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = line.Substring(1, line.Length - 2).Trim()
                ' A repeated header for the same section moves sectionEnd into that later block.
                If String.Equals(current, section, StringComparison.OrdinalIgnoreCase) Then sectionEnd = i + 1
            ElseIf String.Equals(current, section, StringComparison.OrdinalIgnoreCase) AndAlso line.Contains("=") Then
                If String.Equals(line.Split("="c)(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
                sectionEnd = i + 1
            End If
        Next
        Return -1
    End Function

    Private Declare Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    Private Declare Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As Integer, ByVal lpKeyName As Integer, ByVal lpString As Integer, ByVal lpFileName As String) As Integer

    Private ReadOnly profileLock As New Object()
    Private currentUserIdentity As WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
#End Region

#Region "Public Functions"
    Public Sub ScaleDPI(scaleForm As Form)
        If Not DPISize = 1 Then
            ' Declaring a 96 DPI design base lets WinForms scale the form by the ratio of the
            ' current DPI to 96.
            scaleForm.AutoScaleDimensions = New SizeF(96.0!, 96.0!)
            scaleForm.AutoScaleMode = AutoScaleMode.Dpi
        End If
    End Sub

    Public Sub ScaleDPIFont(scaleForm As Control)
        If Not DPISize = 1 Then
            For Each innerControl As Control In scaleForm.Controls
                Dim controlType As Type = innerControl.GetType
                ' Only exact GroupBox and Panel types are descended into; children of other
                ' containers, or of subclasses of these two, keep their fonts.
                If controlType Is GetType(GroupBox) OrElse controlType Is GetType(Panel) Then
                    ' Example: a 9-point font with DPIValue 144 becomes 9 * 96 / 144 = 6 points.
                    innerControl.Font = New Font(innerControl.Font.Name, innerControl.Font.Size * 96 / DPIValue, innerControl.Font.Style, innerControl.Font.Unit, innerControl.Font.GdiCharSet, innerControl.Font.GdiVerticalFont)
                    ScaleDPIFont(innerControl)
                Else
                    innerControl.Font = New Font(innerControl.Font.Name, innerControl.Font.Size * 96 / DPIValue, innerControl.Font.Style, innerControl.Font.Unit, innerControl.Font.GdiCharSet, innerControl.Font.GdiVerticalFont)
                End If
            Next
        End If
    End Sub

    Public Sub MoveAllItems(fromPath As String, toPath As String)
        Dim dInfo As DirectoryInfo = New DirectoryInfo(toPath)
        If dInfo.Exists = False Then dInfo.Create()

        Dim dirInfo As DirectoryInfo = New DirectoryInfo(fromPath)

        ' Only the top level is walked: files first, then whole subfolders with their contents; a
        ' name already in the target throws and stops the move partway.
        For Each fInfo As FileInfo In dirInfo.GetFiles()
            fInfo.MoveTo(Path.Combine(toPath, fInfo.Name))
        Next
        For Each dInfo2 In dirInfo.GetDirectories()
            dInfo2.MoveTo(Path.Combine(toPath, dInfo2.Name))
        Next
    End Sub

    Public Sub CopyAllItems(fromPath As String, toPath As String)
        ' Folders come first so each copied file has its parent; target paths come from replacing
        ' fromPath with toPath in each source path.
        For Each dirPath As String In Directory.GetDirectories(fromPath, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(dirPath.Replace(fromPath, toPath))
        Next
        For Each newPath As String In Directory.GetFiles(fromPath, "*.*", SearchOption.AllDirectories)
            File.Copy(newPath, newPath.Replace(fromPath, toPath), True)
        Next
    End Sub

    Public Sub WriteLog(Message As String, Optional ErrorEX As Exception = Nothing)
        Dim CurrTime As Date = Date.Now
        Using writer As StreamWriter = New StreamWriter(CPath & "Launcher.log", True)
            If ErrorEX Is Nothing Then
                ' No year or zero padding, so 5 March at 09:07 is written as '5-3 9:7'.
                writer.WriteLine(CurrTime.Day & "-" & CurrTime.Month & " " & CurrTime.Hour & ":" & CurrTime.Minute & " - " & Message)
            Else
                writer.WriteLine(CurrTime.Day & "-" & CurrTime.Month & " " & CurrTime.Hour & ":" & CurrTime.Minute & " - " & Message & " --- " & ErrorEX.ToString)
            End If
        End Using
        ' Every logged message reveals the log button and its label on the AutoUpdate form.
        AutoUpdate.btnLog.Visible = True
        AutoUpdate.Label3.Visible = True
    End Sub

    Public Sub WriteLog(Message As String, ErrorEX As ZipErrorEventArgs)
        Dim CurrTime As Date = Date.Now
        Using writer As StreamWriter = New StreamWriter(CPath & "Launcher.log", True)
            writer.WriteLine(CurrTime.Day & "-" & CurrTime.Month & " " & CurrTime.Hour & ":" & CurrTime.Minute & " - " & Message & " --- " & ErrorEX.ToString)
        End Using
        AutoUpdate.btnLog.Visible = True
        AutoUpdate.Label3.Visible = True
    End Sub

    Public Sub CreateDirectory(foldername As String)
        Try
            If Directory.Exists(foldername) = False Then
                ' Access is granted only to a folder this call created; failures are swallowed, so
                ' callers cannot tell whether the folder exists.
                MkDir(foldername)
                GrantAccess(foldername)
            End If
        Catch

        End Try
    End Sub

    Public Sub GrantAccess(fullPath As String)
        Try
            Dim dInfo As DirectoryInfo = New DirectoryInfo(fullPath)
            Dim dSecurity As DirectorySecurity = dInfo.GetAccessControl()
            ' Full control goes to the identity captured at module start, and Everyone gets read
            ' and execute; NoPropagateInherit passes both to direct children only.
            dSecurity.AddAccessRule(New FileSystemAccessRule(currentUserIdentity.User, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
            dSecurity.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.ReadAndExecute, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
            dInfo.SetAccessControl(dSecurity)
        Catch

        End Try

    End Sub

    Public Sub CenterFormShow(Parent As Form, Child As Form)
        ' A minimised or maximised parent leaves the child unshown.
        If Parent.WindowState = FormWindowState.Normal Then
            ' Example: a 400x300 child over an 800x600 parent at (100, 100) lands at (300, 250).
            Dim top = Parent.Top + (Parent.Height - Child.Height) \ 2
            Dim left = Parent.Left + (Parent.Width - Child.Width) \ 2
            Child.Left = left
            Child.Top = top
            Child.Visible = False
            Child.Show(Parent)
        End If
    End Sub

    Public Sub CheckIfRunningAndKill()
        Try
            Dim runningProcesses = System.Diagnostics.Process.GetProcesses()
            ' A process that cannot be killed is skipped, and the rest are still tried.
            Dim selectedProcesses = From p In runningProcesses Where p.ProcessName = "Nova Quest"

            For Each p In selectedProcesses
                Try
                    p.Kill()
                Catch
                End Try
            Next
        Catch

        End Try


    End Sub

    Public Sub CheckIfRunningAndKillLauncher()
        Try
            Dim runningProcesses = Process.GetProcesses()
            ' The current process is excluded so the caller does not end itself.
            Dim selectedProcesses = From p In runningProcesses Where p.ProcessName = "Launcher" And p.Id <> Process.GetCurrentProcess().Id

            For Each p In selectedProcesses
                Try
                    p.Kill()
                Catch
                End Try
            Next
        Catch

        End Try
    End Sub

    Public Sub DBWrite(PathToFile As String, Section As String, Key As String, Value As String)
        ' On Error Resume Next hides any failure, so a failed write is silent.
        On Error Resume Next
        SyncLock (profileLock)
            WritePrivateProfileString(Section, Key, Value, PathToFile)
            ' Null section, key and value is the kernel32 form that flushes its cached copy of the
            ' file.
            FlushPrivateProfileString(Nothing, Nothing, Nothing, PathToFile)
        End SyncLock
    End Sub

    Public Function DBRead(PathToFile As String, Section As String, Key As String, Defaulted As String) As String
        On Error Resume Next
        ' The lock lets only one read or write run at a time within this process.
        SyncLock (profileLock)
            DBRead = ""
            Dim size As Integer
            Dim result As New StringBuilder(20000)
            size = GetPrivateProfileString(Section, Key, Defaulted, result, result.Capacity, PathToFile)
            If size > 0 Then DBRead = Left(result.ToString, size)
            ' An empty stored value, as in 'Key=', reads back as Defaulted, the same as a missing
            ' key.
            If Len(DBRead) = 0 Then DBRead = Defaulted
        End SyncLock
    End Function
#End Region
End Module
