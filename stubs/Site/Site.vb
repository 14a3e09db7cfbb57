' Stand-in for the game's web site novaquest.example and its release step.
'   Site.exe serve <root> <certificate.pfx>   serves the folder <root>: HTTP on 127.0.0.1:80, HTTPS on 127.0.0.1:443
'   Site.exe publish <root> <games> <Launcher.exe> <kind:version>...
'       builds the packages of the releases (kind game or images, oldest first) under <root>/autoUpdate
'       and writes novaquest.version; the game of a release is <games>/<version>/Nova Quest.exe.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Ionic.Zip

Public Module Site
    Function Main(args As String()) As Integer
        If args.Length >= 3 AndAlso args(0) = "serve" Then
            Serve(args(1), New X509Certificate2(args(2), ""))
        ElseIf args.Length >= 4 AndAlso args(0) = "publish" Then
            Publish(args(1), args(2), args(3), args.Skip(4).ToArray())
        Else
            Console.Error.WriteLine("usage: Site.exe serve <root> <certificate.pfx> | publish <root> <games> <Launcher.exe> <kind:version>...")
            Return 2
        End If
        Return 0
    End Function

    Sub Serve(root As String, certificate As X509Certificate2)
        Dim secure As New TcpListener(IPAddress.Loopback, 443)
        Dim plain As New TcpListener(IPAddress.Loopback, 80)
        secure.Start()
        plain.Start()
        Console.WriteLine("Serving " & root & " on http://127.0.0.1:80 and https://127.0.0.1:443")
        Dim https As New Thread(Sub() Accept(secure, root, certificate))
        https.Start()
        Accept(plain, root, Nothing)
    End Sub

    Private Sub Accept(listener As TcpListener, root As String, certificate As X509Certificate2)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Answer(client, root, certificate))
        Loop
    End Sub

    ' Answers one GET with the file that its path names under root, or 404.
    Private Sub Answer(client As TcpClient, root As String, certificate As X509Certificate2)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                If certificate IsNot Nothing Then
                    Dim ssl As New SslStream(stream)
                    ssl.AuthenticateAsServer(certificate, False, SslProtocols.Tls12, False)
                    stream = ssl
                End If
                Dim reader As New StreamReader(stream)
                Dim request As String() = reader.ReadLine().Split(" "c)
                Do While reader.ReadLine() <> ""
                Loop
                Dim parts As String() = Uri.UnescapeDataString(request(1).Split("?"c)(0)).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim file As String = Path.Combine({root}.Concat(parts).ToArray())
                Dim found As Boolean = request(0) = "GET" AndAlso Not parts.Contains("..") AndAlso IO.File.Exists(file)
                Dim body As Byte() = If(found, IO.File.ReadAllBytes(file), Text.Encoding.ASCII.GetBytes("Not found"))
                Dim head As String = If(found, "HTTP/1.1 200 OK", "HTTP/1.1 404 Not Found") & vbCrLf &
                    "Content-Type: " & If(file.EndsWith(".php"), "text/html", "application/octet-stream") & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                stream.Write(Text.Encoding.ASCII.GetBytes(head), 0, head.Length)
                stream.Write(body, 0, body.Length)
                stream.Flush()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ' The site's release step: a package a release, and the version list newest first, as the
    ' launcher reads it: "VType|Version|ZipMD5|ExeMD5" lines, then "LauncherVersion|ZipMD5|ExeMD5".
    Sub Publish(root As String, games As String, launcherExe As String, releases As String())
        Dim folder As String = Path.Combine(root, "autoUpdate")
        Dim lines As New List(Of String)
        For Each release As String In releases
            Dim kind As String = release.Split(":"c)(0)
            Dim version As String = release.Split(":"c)(1)
            Dim package As String
            If kind = "game" Then
                Dim game As String = Path.Combine(games, version, "Nova Quest.exe")
                package = Pack(Path.Combine(folder, version), "Nova Quest.tmp", File.ReadAllBytes(game))
                lines.Insert(0, "1|" & version & "|" & MD5Hex(package) & "|" & MD5Hex(game))
            Else
                package = Pack(Path.Combine(folder, "images", version), "Images/" & version & ".txt", Text.Encoding.ASCII.GetBytes("Images of release " & version))
                lines.Insert(0, "0|" & version & "|" & MD5Hex(package) & "|")
            End If
        Next
        Dim launcherZip As String = Pack(Path.Combine(folder, "launcher"), "Launcher.tmp", File.ReadAllBytes(launcherExe), "Launcher.zip")
        lines.Add(FileVersionInfo.GetVersionInfo(launcherExe).ProductVersion & "|" & MD5Hex(launcherZip) & "|" & MD5Hex(launcherExe))
        File.WriteAllText(Path.Combine(folder, "novaquest.version"), String.Join(vbCrLf, lines))
        File.WriteAllText(Path.Combine(root, "news.php"), "<html><body><h3>Nova Quest news</h3><p>A new release is out.</p></body></html>")
    End Sub

    Private Function Pack(folder As String, entryName As String, content As Byte(), Optional zipName As String = "package.zip") As String
        Directory.CreateDirectory(folder)
        Dim zipPath As String = Path.Combine(folder, zipName)
        Using zip As New ZipFile()
            zip.AddEntry(entryName, content)
            zip.Save(zipPath)
        End Using
        Return zipPath
    End Function

    Function MD5Hex(file As String) As String
        Using hasher As MD5 = MD5.Create(), stream As FileStream = IO.File.OpenRead(file)
            Return String.Concat(hasher.ComputeHash(stream).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Module
