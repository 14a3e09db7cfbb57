' Stand-in for the Windows command processor, put on PATH as "cmd": "cmd /c <commands>" carries out
' the commands joined by "&" that the launcher gives it, CD [/d] <folder> and DEL <files> [/switches],
' with %VAR% from the environment (USERPROFILE being HOME when unset) and "\" as the path separator.
Imports System.Text.RegularExpressions

Module Cmd
    Function Main(args As String()) As Integer
        Dim commands As String = String.Join(" ", args.SkipWhile(Function(a) Not a.Equals("/c", StringComparison.OrdinalIgnoreCase)).Skip(1))
        Dim failed As Integer = 0
        For Each command As String In commands.Split("&"c)
            Dim words As String() = command.Split({" "c, """"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim operands As String() = words.Skip(1).Where(Function(w) Not w.StartsWith("/")).Select(AddressOf Expand).ToArray()
            Select Case If(words.Length > 0, words(0).ToUpper(), "")
                Case "CD"
                    Directory.SetCurrentDirectory(operands.Last())
                Case "DEL"
                    For Each name As String In operands
                        If File.Exists(name) Then
                            File.Delete(name)
                        Else
                            Console.Error.WriteLine("Could Not Find " & Path.GetFullPath(name))
                            failed = 1
                        End If
                    Next
            End Select
        Next
        Return failed
    End Function

    Private Function Expand(word As String) As String
        Return Regex.Replace(word, "%(\w+)%", Function(m) If(Environment.GetEnvironmentVariable(m.Groups(1).Value), If(m.Groups(1).Value.ToUpper() = "USERPROFILE", Environment.GetEnvironmentVariable("HOME"), m.Value))).Replace("\"c, Path.DirectorySeparatorChar)
    End Function
End Module
