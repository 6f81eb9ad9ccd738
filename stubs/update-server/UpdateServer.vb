' Stand-in for the maker's update server, which can't be had here. It serves a site folder on the
' URLs that the setup manager's App.config names: the manifest built from the files under
' FilesFolder, those files, the DownloadEndpoint for .php files, "<url>.sha256" for any file it
' serves, and the requirements. Anything else is 404.
' Usage: update-server.exe <site folder> <setup manager's .exe.config>
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module UpdateServer

    Private site As String
    Private settings As Dictionary(Of String, String)

    Sub Main(args As String())
        site = Path.GetFullPath(args(0))
        settings = XDocument.Load(args(1)).Descendants("add").ToDictionary(
            Function(e) e.Attribute("key").Value, Function(e) e.Attribute("value").Value)

        Using listener As New HttpListener()
            listener.Prefixes.Add(settings("BaseUrl"))
            listener.Start()
            Console.WriteLine("Serving " & site & " on " & settings("BaseUrl"))
            Do
                Dim context = listener.GetContext()
                Try
                    Answer(context)
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
                context.Response.Close()
            Loop
        End Using
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim urlPath = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
        Dim relative = urlPath.Substring(New Uri(settings("BaseUrl")).AbsolutePath.Length)
        Dim body As Byte() = Nothing

        If relative = settings("ManifestFile") Then
            body = Encoding.UTF8.GetBytes(BuildManifest())
        ElseIf urlPath = New Uri(settings("DownloadEndpoint")).AbsolutePath Then
            body = ReadFile(Path.Combine(FilesFolder(), context.Request.QueryString("file")))
        ElseIf relative.EndsWith(".sha256") Then
            Dim file = Path.Combine(site, relative.Substring(0, relative.Length - 7))
            If IO.File.Exists(file) Then body = Encoding.ASCII.GetBytes(Sha256Of(file) & "  " & Path.GetFileName(file))
        Else
            body = ReadFile(Path.Combine(site, relative))
        End If

        Console.WriteLine(If(body Is Nothing, "404 ", "200 ") & context.Request.RawUrl)
        If body Is Nothing Then
            context.Response.StatusCode = 404
        Else
            context.Response.OutputStream.Write(body, 0, body.Length)
        End If
    End Sub

    Private Function FilesFolder() As String
        Return Path.Combine(site, settings("FilesFolder").Trim("/"c))
    End Function

    Private Function ReadFile(file As String) As Byte()
        Return If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
    End Function

    Private Function Sha256Of(file As String) As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(IO.File.ReadAllBytes(file))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Function BuildManifest() As String
        Dim root = FilesFolder()
        Dim entries = Directory.GetFiles(root, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).Select(
            Function(f) "{""Path"":" & JsonString(f.Substring(root.Length + 1).Replace("\"c, "/"c)) &
                        ",""SHA256"":""" & Sha256Of(f) & """}")
        Dim version = IO.File.ReadAllText(Path.Combine(site, "version.txt")).Trim()
        Return "{""Version"":" & JsonString(version) & ",""Files"":[" & String.Join(",", entries) & "]}"
    End Function

    Private Function JsonString(value As String) As String
        Return """" & value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

End Module
