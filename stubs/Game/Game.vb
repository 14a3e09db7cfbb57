' Stand-in for the game "Nova Quest.exe": built once a release with its product version
' (dotnet build -p:Version=...), it records each run as a line in "Nova Quest.ran" beside it.
Module Game
    Sub Main(args As String())
        Dim exe As String = Reflection.Assembly.GetExecutingAssembly().Location
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(exe), "Nova Quest.ran"), FileVersionInfo.GetVersionInfo(exe).ProductVersion & " " & String.Join(" ", args) & vbCrLf)
    End Sub
End Module
