''' <summary>Install from the window: its folders, the program files, the C:\ copy and the fonts.</summary>
Public Class ProgramFilesTests

    ''' <summary>
    ''' The vbLf makes this prefix fail on a warning dialog: "اكتمل التثبيت" is followed there by a
    ''' space and more words, not by a line break.
    ''' </summary>
    Private Const Succeeded As String = "اكتمل التثبيت" & vbLf
    Private Const Warned As String = "اكتمل التثبيت مع وجود تحذيرات" & vbLf

    Private Shared Function Served(run As InstallRun, file As String) As String
        Return Path.Combine(run.Site, "files", file)
    End Function

    <Fact>
    Public Sub InstallCreatesItsFoldersAndLocksTheFieldsWhileItRuns()
        Using run As New InstallRun()
            ' ReportViewer and MySQL are recorded as installed, so that only the program-file
            ' steps run and success means a plain success dialog.
            run.RecordReportViewerAndMySqlInstalled()
            Dim lockedDuringDownload As Boolean
            ' The callback runs when the download log line appears, so it sees the fields as they
            ' are mid-install: read-only boxes and disabled buttons.
            run.Driver.WatchLog(
                Sub(log) If log.Contains("جاري تنزيل ملفات البرنامج") Then lockedDuringDownload =
                    CType(run.Driver.Field("txtInstallPath"), TextBox).ReadOnly AndAlso Not run.Driver.Field("btnInstall").Enabled AndAlso
                    CType(run.Driver.Field("txtPort"), TextBox).ReadOnly AndAlso Not run.Driver.Field("btnBrowse").Enabled)
            run.Install()

            For Each folder In {"app_Files", "Requirements", "bkb"}
                Assert.True(Directory.Exists(Path.Combine(run.InstallPath, folder)), folder)
            Next
            Assert.True(lockedDuringDownload)
            ' After the install the path box must be editable and the button enabled again.
            Assert.False(CType(run.Driver.Field("txtInstallPath"), TextBox).ReadOnly)
            Assert.True(run.Driver.Field("btnInstall").Enabled)
            Assert.StartsWith(Succeeded, Assert.Single(run.Driver.Dialogs))
        End Using
    End Sub

    <Fact>
    Public Sub InstallDownloadsEveryFileOfTheManifest()
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            run.Install()

            Dim served = Directory.GetFiles(Path.Combine(run.Site, "files"), "*", SearchOption.AllDirectories)
            ' The sample site serves six files; each must arrive under app_Files at the same
            ' relative path with the same bytes.
            Assert.Equal(6, served.Length)
            For Each file In served
                Dim installed = run.AppFiles & file.Substring(Path.Combine(run.Site, "files").Length)
                Assert.Equal(IO.File.ReadAllBytes(file), IO.File.ReadAllBytes(installed))
            Next
            ' No .download file may be left behind once every file is in place.
            Assert.Empty(Directory.GetFiles(run.AppFiles, "*.download", SearchOption.AllDirectories))
        End Using
    End Sub

    <Fact>
    Public Sub SecondInstallSkipsMatchingFilesAndDownloadsAChangedOne()
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            run.Install()
            ' Only settings.xml changes on the server between the two installs, so the second
            ' manifest gives it a new hash while readme.txt keeps its old one.
            IO.File.WriteAllText(Served(run, "Data/settings.xml"), "<settings version=""2"" />")
            run.Install()

            Assert.Contains("الملف مطابق، تم تخطي التنزيل: readme.txt", run.Driver.Log)
            Assert.Contains("الملف موجود ولكن SHA256 مختلف، سيتم تنزيله: Data/settings.xml", run.Driver.Log)
            ' A file whose hash still matches must not be downloaded again.
            Assert.DoesNotContain("بدء تنزيل: readme.txt", run.Driver.Log)
            Assert.Equal("<settings version=""2"" />", IO.File.ReadAllText(Path.Combine(run.AppFiles, "Data", "settings.xml")))
        End Using
    End Sub

    ' The file changes on the server once the manifest is read: it is then missing, or its bytes no
    ' longer match the manifest's SHA-256.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub AFileThatFailsIsLoggedCountedAndSkipped(missing As Boolean)
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            Dim failing = Served(run, "readme.txt")
            Dim changed = False
            run.Driver.WatchLog(
                Sub(log)
                    ' The flag makes the server-side change happen only once, at the first log
                    ' line saying the manifest loaded, so the manifest already lists the old hash.
                    If changed OrElse Not log.Contains("تم تحميل Manifest بنجاح.") Then Return
                    changed = True
                    If missing Then IO.File.Delete(failing) Else IO.File.WriteAllText(failing, "changed after the manifest")
                End Sub)
            run.Install()

            ' The failing file is logged, and neither it nor its .download file is kept, while the
            ' other files still install.
            Assert.Contains("[ERROR] فشل تحميل الملف:", run.Driver.Log)
            Assert.False(IO.File.Exists(Path.Combine(run.AppFiles, "readme.txt")))
            Assert.False(IO.File.Exists(Path.Combine(run.AppFiles, "readme.txt.download")))
            Assert.True(IO.File.Exists(Path.Combine(run.AppFiles, "Data", "settings.xml")))
            Dim dialog = Assert.Single(run.Driver.Dialogs)
            ' One failed file turns the dialog into the warning form with a count of 1, and the
            ' button is enabled again.
            Assert.StartsWith(Warned, dialog)
            Assert.Contains("عدد الملفات التي حدث خطأ أثناء تحميلها: 1", dialog)
            Assert.True(run.Driver.Field("btnInstall").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub FatooraFolderIsCopiedToCAndTheVersionWritten()
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            run.Install()

            ' The C:\ copy lands under WorkFolder/C:/fatoora-zatca-for-dotnet-php, which
            ' InstallRun prepares for Mono's path mapping.
            For Each file In {"index.php", "src/Invoice.php"}
                Assert.Equal(IO.File.ReadAllBytes(Served(run, "fatoora-zatca-for-dotnet-php/" & file)),
                             IO.File.ReadAllBytes(Path.Combine(run.Driver.WorkFolder, "C:", "fatoora-zatca-for-dotnet-php", file)))
            Next
            ' version.txt must hold the served version trimmed of surrounding whitespace, the same
            ' value the manifest carries.
            Assert.Equal(IO.File.ReadAllText(Path.Combine(run.Site, "version.txt")).Trim(), IO.File.ReadAllText(Path.Combine(run.InstallPath, "version.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub FontsAreCopiedToTheFontsFolderAndRegistered()
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            run.Install()

            ' The font file must be in the system fonts folder and registered under the Fonts key,
            ' both of which InstallRun's Dispose removes.
            Assert.True(IO.File.Exists(Path.Combine(InstallRun.FontsFolder, "VelnoDexSans.ttf")))
            Using fonts = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts")
                Assert.Equal("VelnoDexSans.ttf", fonts.GetValue("VelnoDexSans"))
            End Using
        End Using
    End Sub

End Class
