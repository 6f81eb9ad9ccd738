Imports System.Configuration
Imports System.Net.Sockets

''' <summary>
''' An install from the window, with what it needs on this machine: the update server stand-in
''' serving a copy of the sample site (Site), icacls.exe's stand-in on PATH, the registry keys and fonts
''' folder that every Windows has, the folder that Mono maps C:\fatoora-zatca-for-dotnet-php to, and a link named
''' "C:\fatoora-zatca-for-dotnet-php" pointing at it (File.Copy maps a relative "C:\..." path while Directory.CreateDirectory
''' makes its sub-folders under that literal name). Registry records made through
''' Record are removed, and the server stopped, when it is disposed.
''' </summary>
Public NotInheritable Class InstallRun
    Implements IDisposable

    Public Shared ReadOnly Repository As String = FindRepository(AppDomain.CurrentDomain.BaseDirectory)
    Public Shared ReadOnly FontsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)

    ' icacls.exe's stand-in, found on PATH as on Windows.
    Shared Sub New()
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Repository, "stubs", "windows", "bin") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public ReadOnly Driver As New WindowDriver()
    Public ReadOnly Site As String = Path.Combine(Driver.WorkFolder, "site")
    Public ReadOnly InstallPath As String = Path.Combine(Driver.WorkFolder, "VelnoDex")
    Public ReadOnly AppFiles As String = Path.Combine(InstallPath, "app_Files")
    Private ReadOnly server As Process
    Private ReadOnly records As New List(Of Tuple(Of RegistryKey, String))

    Public Sub New()
        CopyFolder(Path.Combine(Repository, "stubs", "update-server", "bin", "site"), Site)
        Directory.CreateDirectory(Path.Combine(Driver.WorkFolder, "C:", "fatoora-zatca-for-dotnet-php"))
        Process.Start("ln", "-s C:/fatoora-zatca-for-dotnet-php ""C:\fatoora-zatca-for-dotnet-php""").WaitForExit()
        Directory.CreateDirectory(FontsFolder)
        For Each key In {"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts", "SYSTEM\CurrentControlSet\Control\Nls\CodePage",
                         "SYSTEM\CurrentControlSet\Control\Nls\Language", "SYSTEM\CurrentControlSet\Control\Nls\Locale"}
            Record(Registry.LocalMachine, key)
        Next
        Record(Registry.CurrentUser, "Control Panel\International")

        server = Process.Start(New ProcessStartInfo(Path.Combine(Repository, "stubs", "update-server", "bin", "update-server.exe"),
            """" & Site & """ """ & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & """") With {.UseShellExecute = False})
        Dim baseUrl As New Uri(ConfigurationManager.AppSettings("BaseUrl"))
        WaitForPort(baseUrl.Host, baseUrl.Port)
    End Sub

    ''' <summary>Waits, up to 10 s, until a server takes connections on the port.</summary>
    Public Shared Sub WaitForPort(host As String, port As Integer)
        For attempt = 1 To 100
            Try
                Using New TcpClient(host, port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>Creates the key, with the value when one is given, unless it is there; it is removed at the end.</summary>
    Public Sub Record(root As RegistryKey, key As String, Optional name As String = Nothing, Optional value As String = Nothing)
        If root.OpenSubKey(key) Is Nothing Then RemoveAtEnd(root, key)
        Using created = root.CreateSubKey(key)
            If name IsNot Nothing Then created.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>The key is removed at the end, when something other than Record creates it.</summary>
    Public Sub RemoveAtEnd(root As RegistryKey, key As String)
        records.Add(Tuple.Create(root, key))
    End Sub

    Public Sub RecordReportViewerInstalled()
        Record(Registry.LocalMachine, "SOFTWARE\Classes\Installer\Products\TestReportViewer", "ProductName", "Microsoft ReportViewer 2010 Redistributable")
    End Sub

    Public Sub RecordMySqlInstalled()
        Record(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\TestMySql", "DisplayName", "MySQL Server 5.7")
    End Sub

    Public Sub RecordReportViewerAndMySqlInstalled()
        RecordReportViewerInstalled()
        RecordMySqlInstalled()
    End Sub

    Public Sub Install()
        Driver.Type("txtInstallPath", InstallPath)
        Driver.Click("btnInstall")
    End Sub

    ''' <summary>Calls Form1's own private method, for a step that the window can't reach here.</summary>
    Public Function CallStep(name As String, ParamArray args As Object()) As Object
        Return GetType(VelnoDex.SetupManager.Form1).GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Driver.Window, args)
    End Function

    Private Shared Function FindRepository(folder As String) As String
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function

    Private Shared Sub CopyFolder(source As String, destination As String)
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target = destination & file.Substring(source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        For Each item In records
            item.Item1.DeleteSubKeyTree(item.Item2, False)
        Next
        IO.File.Delete(Path.Combine(FontsFolder, "VelnoDexSans.ttf"))
        Using fonts = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts", True)
            fonts?.DeleteValue("VelnoDexSans", False)
        End Using
        Driver.Dispose()
    End Sub

End Class
