Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets

''' <summary>Install from the window: the MySQL Server 5.7.44 steps, with ReportViewer recorded as present.</summary>
Public Class MySqlTests

    Private Const ServiceName As String = "VelnoDexTestMySQL"
    ''' <summary>
    ''' Logged whenever the install gets as far as starting the service, so the tests below use it
    ''' as proof that every earlier MySQL step went through.
    ''' </summary>
    Private Const ServiceStartFails As String = "فشل تشغيل خدمة MySQL."

    ' The window's MySQL fields typed: setup and data folders in the run's folder, a free port.
    Private Shared Function Prepare(Optional port As String = Nothing) As InstallRun
        ' ReportViewer is recorded as present so that its step is skipped and the dialog and log
        ' depend on the MySQL steps alone.
        Dim run As New InstallRun()
        run.RecordReportViewerInstalled()
        run.RemoveAtEnd(Registry.LocalMachine, "SYSTEM\CurrentControlSet\Services\" & ServiceName)
        run.Driver.Type("txt_mysql_setup_path", Path.Combine(run.Driver.WorkFolder, "MySQL Server 5.7"))
        run.Driver.Type("txt_mysql_data_path", DataPath(run))
        run.Driver.Type("txtMySqlServiceName", ServiceName)
        ' A given port is typed as it is, even when it is not a number, for the validation test;
        ' otherwise a port free at this moment is chosen.
        run.Driver.Type("txtPort", If(port, FreePort().ToString()))
        Return run
    End Function

    Private Shared Function DataPath(run As InstallRun) As String
        Return Path.Combine(run.Driver.WorkFolder, "MySQL Data")
    End Function

    Private Shared Function Zip(run As InstallRun) As String
        Return Path.Combine(run.InstallPath, "Requirements", "mysql-5.7.44-winx64.zip")
    End Function

    Private Shared Function ServedZip(run As InstallRun) As String
        Return Path.Combine(run.Site, "requirements", "mysql-5.7.44-winx64.zip")
    End Function

    ''' <summary>
    ''' Binding to port 0 makes the system pick an unused port; the listener is stopped straight
    ''' away so the installed server can bind that port later.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Assigning to the function's name sets its return value, so the port is read before Stop
        ' and still returned after it.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub PresentMySqlServerIsLeftAsItIs(foundInRegistry As Boolean)
        ' Both cases must count as an existing server: an Uninstall entry named "MySQL Server
        ' 5.7", or a mysqld.exe under C:\MySQL\bin with no registry record.
        Using run = Prepare()
            If foundInRegistry Then
                run.RecordMySqlInstalled()
            Else
                ' Under Mono a relative "C:\MySQL" is a folder of that name in the current folder.
                Process.Start("install", "-D /dev/null ""C:\MySQL/bin/mysqld.exe""").WaitForExit()
            End If
            run.Install()

            ' Nothing of MySQL may happen: no zip in Requirements, no data folder, and the dialog
            ' still reports plain success.
            Assert.Contains("سيتم تخطي جميع إجراءات MySQL.", run.Driver.Log)
            Assert.False(IO.File.Exists(Zip(run)))
            Assert.False(Directory.Exists(DataPath(run)))
            Assert.StartsWith("اكتمل التثبيت" & vbLf, Assert.Single(run.Driver.Dialogs))
        End Using
    End Sub

    <Fact>
    Public Sub AbsentMySqlServerIsInstalledUpToItsService()
        Using run = Prepare()
            run.Install()

            ' The zip kept in Requirements must be byte for byte the one the server holds.
            Assert.Equal(IO.File.ReadAllBytes(ServedZip(run)), IO.File.ReadAllBytes(Zip(run)))
            Assert.True(IO.File.Exists(Path.Combine(run.Driver.WorkFolder, "MySQL Server 5.7", "bin", "mysqld.exe")))
            Assert.Contains("تم ضبط صلاحيات MySQL بنجاح.", run.Driver.Log)
            Assert.True(Directory.Exists(Path.Combine(DataPath(run), "mysql")))
            Dim myIni = Path.Combine(DataPath(run), "my.ini")
            ' The vbLf after the number makes sure the whole port was written, so a port such as
            ' 3306 is not matched by a line with 33060.
            Assert.Contains("port=" & run.Driver.Field("txtPort").Text & vbLf, IO.File.ReadAllText(myIni))
            Using service = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName)
                Assert.Contains("mysqld.exe"" --defaults-file=""" & myIni & """ " & ServiceName, CStr(service.GetValue("ImagePath")))
            End Using
            ' Windows' service manager: Mono's ServiceController throws NotImplementedException.
            Assert.Contains(ServiceStartFails, run.Driver.Log)
            ' The failed service start turns the whole install into an error dialog, even though
            ' every file and registry step before it succeeded.
            Assert.StartsWith("خطأ في التثبيت" & vbLf, Assert.Single(run.Driver.Dialogs))
        End Using
    End Sub

    <Fact>
    Public Sub AccountsAreSetUpOnTheServerThatTheRunDescribes()
        Using run = Prepare()
            run.Install()
            Dim port = CInt(run.Driver.Field("txtPort").Text)
            Dim rootPassword = ConfigurationManager.AppSettings("MySqlRootPassword")
            Dim user = ConfigurationManager.AppSettings("MySqlAdditionalUser")
            Dim password = ConfigurationManager.AppSettings("MySqlAdditionalPassword")

            ' Started as the service would start it.
            Dim server = Process.Start(New ProcessStartInfo("/usr/sbin/mariadbd",
                "--defaults-file=""" & Path.Combine(DataPath(run), "my.ini") & """ --user=root --lc-messages-dir=/usr/share/mysql" &
                " --version=5.7.44 --socket=""" & Path.Combine(DataPath(run), "mysql.sock") & """") With {.UseShellExecute = False})
            ' The Finally kills the server even when an assertion fails, so no mariadbd keeps the
            ' port after the test.
            Try
                InstallRun.WaitForPort("127.0.0.1", port)
                ' CallStep invokes Form1's private steps by reflection in the order the install
                ' would call them, passing the port and root password from the test config.
                run.CallStep("ConfigureRootUser", port, rootPassword)
                Assert.True(CBool(run.CallStep("TestMySqlRoot", port, rootPassword)))
                ' Creating the user first with another password and then with the configured one
                ' checks that a second call updates an existing user rather than failing or
                ' leaving the old password.
                run.CallStep("CreateOrUpdateAdditionalUser", port, rootPassword, user, "first password")
                run.CallStep("CreateOrUpdateAdditionalUser", port, rootPassword, user, password)
                run.CallStep("GrantAdditionalUserPrivileges", port, rootPassword, user)
                Assert.True(CBool(run.CallStep("TestAdditionalMySqlUser", port, user, password)))
                ' The first password must now be refused, which proves the second call replaced
                ' it.
                Assert.False(CBool(run.CallStep("TestAdditionalMySqlUser", port, user, "first password")))
                Assert.Contains("CURRENT_USER(): " & user & "@localhost", run.Driver.Log)
                Assert.Contains("VERSION(): 5.7.44", run.Driver.Log)
            Finally
                server.Kill()
                server.WaitForExit()
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ZipInRequirementsIsReusedOnlyWhenItMatches(matching As Boolean)
        ' Whatever is already in Requirements is either kept or replaced, but in both cases the
        ' file must end up equal to the served zip.
        Using run = Prepare()
            Directory.CreateDirectory(Path.GetDirectoryName(Zip(run)))
            If matching Then IO.File.Copy(ServedZip(run), Zip(run)) Else IO.File.WriteAllText(Zip(run), "damaged")
            run.Install()

            ' The download log line must appear only for the damaged copy; a matching copy is
            ' reused without a download.
            Assert.Equal(Not matching, run.Driver.Log.Contains("بدء تنزيل MySQL Server 5.7.44..."))
            Assert.Equal(IO.File.ReadAllBytes(ServedZip(run)), IO.File.ReadAllBytes(Zip(run)))
            ' In both cases the install goes on to the service start, so reusing or replacing the
            ' zip does not stop it.
            Assert.Contains(ServiceStartFails, run.Driver.Log)
        End Using
    End Sub

    <Theory>
    <InlineData("port")>
    <InlineData("70000")>
    Public Sub PortThatIsNotANumberInRangeStopsTheInstall(port As String)
        Using run = Prepare(port)
            run.Install()

            Dim dialog = Assert.Single(run.Driver.Dialogs)
            Assert.StartsWith("خطأ في التثبيت" & vbLf, dialog)
            Assert.Contains(If(port = "port", "قيمة MySqlPort غير صحيحة.", "منفذ MySQL غير صحيح: 70000"), dialog)
            Assert.False(IO.File.Exists(Zip(run)))
        End Using
    End Sub

    <Fact>
    Public Sub DataFolderThatIsNotEmptyStopsTheInstallAndKeepsItsFiles()
        ' A data folder that is not empty must stop the install before initialization, leaving
        ' exactly the one file there with its contents unchanged.
        Using run = Prepare()
            Directory.CreateDirectory(DataPath(run))
            IO.File.WriteAllText(Path.Combine(DataPath(run), "orders.ibd"), "data")
            run.Install()

            Assert.Contains("مجلد MySQL Data Directory ليس فارغاً.", Assert.Single(run.Driver.Dialogs))
            Assert.Equal({Path.Combine(DataPath(run), "orders.ibd")}, Directory.GetFileSystemEntries(DataPath(run)))
            Assert.Equal("data", IO.File.ReadAllText(Path.Combine(DataPath(run), "orders.ibd")))
        End Using
    End Sub

    <Fact>
    Public Sub ZipThatDoesNotMatchTheServersSha256StopsTheInstall()
        Using run = Prepare()
            ' The zip changes on the server once its .sha256 has been read.
            run.Driver.WatchLog(Sub(log) If log.Contains("بدء تنزيل MySQL Server 5.7.44...") Then IO.File.WriteAllText(ServedZip(run), "changed"))
            run.Install()

            Assert.Contains("ملف MySQL الذي تم تنزيله لا يطابق الملف الموجود على السيرفر.", Assert.Single(run.Driver.Dialogs))
            ' After the mismatch neither the zip nor a data folder may be left behind.
            Assert.False(IO.File.Exists(Zip(run)))
            Assert.False(Directory.Exists(DataPath(run)))
        End Using
    End Sub

End Class
