' Stand-in for the Windows Script Host's "WScript.Shell" COM object, compiled into the launcher
' where there is no COM: Mono's CreateObject makes the class whose ProgId fits. Only the members
' that the launcher calls; a shortcut is written as a text file naming its target and folder.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WScriptShell
    Public Function SpecialFolders(name As String) As String
        Return Directory.CreateDirectory(Environment.GetFolderPath(CType([Enum].Parse(GetType(Environment.SpecialFolder), name), Environment.SpecialFolder))).FullName
    End Function

    Public Function ExpandEnvironmentStrings(text As String) As String
        Return Environment.ExpandEnvironmentVariables(text)
    End Function

    Public Function CreateShortcut(path As String) As WScriptShortcut
        Return New WScriptShortcut With {.FullName = path}
    End Function
End Class

Public Class WScriptShortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property WindowStyle As Integer

    Public Sub Save()
        File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "WindowStyle=" & WindowStyle})
    End Sub
End Class
