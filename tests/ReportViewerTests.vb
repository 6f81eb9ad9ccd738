''' <summary>Install from the window: the ReportViewer 2010 step, with MySQL recorded as present.</summary>
Public Class ReportViewerTests

    Private Const ProductKey As String = "SOFTWARE\Classes\Installer\Products\6BE3B91CC45B40234AFD8834E2C0977F"

    Private Shared Function Prepare() As InstallRun
        Dim run As New InstallRun()
        ' MySQL is recorded as present so that its steps are skipped and the outcome depends only
        ' on the ReportViewer step.
        run.RecordMySqlInstalled()
        run.RemoveAtEnd(Registry.LocalMachine, ProductKey)
        Return run
    End Function

    Private Shared Function Requirement(run As InstallRun) As String
        Return Path.Combine(run.InstallPath, "Requirements", "ReportViewer.exe")
    End Function

    Private Shared Function ServedInstaller(run As InstallRun) As String
        Return Path.Combine(run.Site, "requirements", "ReportViewer.exe")
    End Function

    <Fact>
    Public Sub RecordedReportViewerIsNotDownloaded()
        Using run = Prepare()
            run.RecordReportViewerInstalled()
            run.Install()

            Assert.Contains("ReportViewer مثبت مسبقاً.", run.Driver.Log)
            ' No installer may be downloaded into Requirements.
            Assert.False(IO.File.Exists(Requirement(run)))
            Assert.StartsWith("اكتمل التثبيت" & vbLf, Assert.Single(run.Driver.Dialogs))
        End Using
    End Sub

    <Fact>
    Public Sub MissingReportViewerIsDownloadedCheckedAndInstalled()
        Using run = Prepare()
            run.Install()

            ' The file kept in Requirements must equal the served installer byte for byte.
            Assert.Equal(IO.File.ReadAllBytes(ServedInstaller(run)), IO.File.ReadAllBytes(Requirement(run)))
            Assert.Contains("تم حفظ ReportViewer في:", run.Driver.Log)
            Assert.Contains("تم تثبيت ReportViewer بنجاح.", run.Driver.Log)
            Using product = Registry.LocalMachine.OpenSubKey(ProductKey)
                Assert.Contains("ReportViewer 2010", CStr(product.GetValue("ProductName")))
            End Using
            Assert.StartsWith("اكتمل التثبيت" & vbLf, Assert.Single(run.Driver.Dialogs))
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub CopyInRequirementsIsReusedOnlyWhenItMatches(matching As Boolean)
        Using run = Prepare()
            Directory.CreateDirectory(Path.GetDirectoryName(Requirement(run)))
            ' A matching copy must be reused without a download; a damaged one must be replaced,
            ' and in both cases the installer must still run.
            If matching Then IO.File.Copy(ServedInstaller(run), Requirement(run)) Else IO.File.WriteAllText(Requirement(run), "damaged")
            run.Install()

            Assert.Equal(Not matching, run.Driver.Log.Contains("بدء تنزيل ReportViewer..."))
            Assert.Equal(IO.File.ReadAllBytes(ServedInstaller(run)), IO.File.ReadAllBytes(Requirement(run)))
            Assert.Contains("تم تثبيت ReportViewer بنجاح.", run.Driver.Log)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadThatDoesNotMatchTheServersSha256StopsTheInstall()
        Using run = Prepare()
            ' The installer changes on the server once its .sha256 has been read.
            run.Driver.WatchLog(Sub(log) If log.Contains("بدء تنزيل ReportViewer...") Then IO.File.WriteAllText(ServedInstaller(run), "changed"))
            run.Install()

            Assert.StartsWith("خطأ في التثبيت" & vbLf, Assert.Single(run.Driver.Dialogs))
            Assert.Contains("ملف ReportViewer الذي تم تنزيله لا يطابق الملف الموجود على السيرفر.", run.Driver.Dialogs(0))
            ' After the mismatch nothing is kept in Requirements and the installer never runs, so
            ' the product key is absent and the status label reports failure.
            Assert.False(IO.File.Exists(Requirement(run)))
            Assert.Null(Registry.LocalMachine.OpenSubKey(ProductKey))
            Assert.Equal("فشل التثبيت.", run.Driver.Field("lblStatus").Text)
        End Using
    End Sub

End Class
