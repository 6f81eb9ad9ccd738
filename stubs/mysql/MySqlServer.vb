' Stand-in for bin\mysqld.exe of MySQL 5.7.44's Windows zip, backed by Debian's MariaDB
' (mariadb-server). It does the two things the setup manager asks of it:
'   --initialize-insecure --basedir=B --datadir=D   initializes D as MySQL 5.7 does: root@localhost
'                                                   with an empty password, and the system accounts.
'   --install NAME --defaults-file=F                 registers the service NAME as Windows does, under
'                                                   HKLM\SYSTEM\CurrentControlSet\Services\NAME.
Imports Microsoft.Win32

Module MySqlServer

    Function Main(args As String()) As Integer
        Try
            If args.Contains("--initialize-insecure") Then Return Initialize(Value(args, "--datadir="))
            Dim install = Array.IndexOf(args, "--install")
            If install >= 0 Then Return InstallService(args(install + 1), Value(args, "--defaults-file="))
            Console.Error.WriteLine("mysqld stand-in: unknown arguments: " & String.Join(" ", args))
        Catch ex As Exception
            Console.Error.WriteLine("mysqld stand-in: " & ex.Message)
        End Try
        Return 1
    End Function

    Private Function Value(args As String(), name As String) As String
        Dim arg = args.FirstOrDefault(Function(a) a.StartsWith(name))
        If arg Is Nothing Then Throw New ArgumentException(name & " is missing.")
        Return arg.Substring(name.Length)
    End Function

    Private Function Initialize(dataPath As String) As Integer
        ' mariadb-install-db also makes root@127.0.0.1, root@::1, root@<host> and anonymous users;
        ' mariadb.sys@localhost, which owns the mysql.user view, stays.
        Dim onlyRoot = Path.GetTempFileName()
        File.WriteAllText(onlyRoot, "DELETE FROM mysql.global_priv WHERE User = '' OR (User = 'root' AND Host <> 'localhost');" & vbLf)
        Try
            ' Run in the data folder: mariadb-install-db breaks on a --datadir with spaces in it.
            Dim info As New ProcessStartInfo("mariadb-install-db",
                "--no-defaults --user=root --auth-root-authentication-method=normal --skip-test-db" &
                " --datadir=. --extra-file=""" & onlyRoot & """") With {.UseShellExecute = False, .WorkingDirectory = dataPath}
            Using installer = Process.Start(info)
                installer.WaitForExit()
                Return installer.ExitCode
            End Using
        Finally
            File.Delete(onlyRoot)
        End Try
    End Function

    Private Function InstallService(name As String, defaultsFile As String) As Integer
        Dim key = "SYSTEM\CurrentControlSet\Services\" & name
        If Registry.LocalMachine.OpenSubKey(key) IsNot Nothing Then
            Console.Error.WriteLine("The service already exists!")
            Return 1
        End If
        Dim mysqld = Reflection.Assembly.GetEntryAssembly().Location
        Using service = Registry.LocalMachine.CreateSubKey(key)
            service.SetValue("ImagePath", """" & mysqld & """ --defaults-file=""" & defaultsFile & """ " & name)
            service.SetValue("DisplayName", name)
            service.SetValue("Start", 2, RegistryValueKind.DWord)
            service.SetValue("Type", 16, RegistryValueKind.DWord)
        End Using
        Console.WriteLine("Service successfully installed.")
        Return 0
    End Function

End Module
