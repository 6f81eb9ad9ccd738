''' <summary>Install from the window, ReportViewer and MySQL recorded as present: the Windows settings and the end.</summary>
Public Class WindowsSettingsTests

    ''' <summary>
    ''' Reads one registry value. The key must exist, because OpenSubKey returns Nothing for a
    ''' missing key and GetValue would then throw.
    ''' </summary>
    Private Shared Function Value(root As RegistryKey, key As String, name As String) As Object
        Using opened = root.OpenSubKey(key)
            Return opened.GetValue(name)
        End Using
    End Function

    <Fact>
    Public Sub InstallSetsTheDateFormatAndTheArabicSaudiSystemLocale()
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            run.Install()

            ' The trailing backslash lets each subkey name be appended directly.
            Const Nls = "SYSTEM\CurrentControlSet\Control\Nls\"
            Assert.Equal("1256", Value(Registry.LocalMachine, Nls & "CodePage", "ACP"))
            Assert.Equal("720", Value(Registry.LocalMachine, Nls & "CodePage", "OEMCP"))
            Assert.Equal("0401", Value(Registry.LocalMachine, Nls & "Language", "Default"))
            ' The empty name reads the key's unnamed default value.
            Assert.Equal("00000401", Value(Registry.LocalMachine, Nls & "Locale", ""))
            Assert.Equal("yyyy/MM/dd", Value(Registry.CurrentUser, "Control Panel\International", "sShortDate"))
            Assert.Equal("dddd, MMMM d, yyyy", Value(Registry.CurrentUser, "Control Panel\International", "sLongDate"))
            Assert.Equal("/", Value(Registry.CurrentUser, "Control Panel\International", "sDate"))
            ' Control Panel's intl.cpl and the user32 broadcast are Windows' own: their failure is logged.
            Assert.Contains("فشل تغيير Regional Format", run.Driver.Log)
            ' Assert.Single makes the completion message the only dialog, so the failed Regional
            ' Format step produced a log line and no dialog.
            Assert.StartsWith("اكتمل التثبيت" & vbLf, Assert.Single(run.Driver.Dialogs))
        End Using
    End Sub

    <Fact>
    Public Sub StepThatThrowsEndsWithTheErrorDialogAndResetsTheProgress()
        Using run As New InstallRun()
            run.RecordReportViewerAndMySqlInstalled()
            ' Deleting this folder from the site makes a copy step throw with the folder-not-found
            ' message checked below.
            Directory.Delete(Path.Combine(run.Site, "files", "fatoora-zatca-for-dotnet-php"), True)
            run.Install()

            Dim dialog = Assert.Single(run.Driver.Dialogs)
            Assert.StartsWith("خطأ في التثبيت" & vbLf, dialog)
            Assert.Contains("المجلد المطلوب نسخه غير موجود", dialog)
            ' After the failure the window must be usable again: progress back at zero, Install
            ' enabled, and the data path field editable.
            Assert.Equal(0, CType(run.Driver.Field("ProgressBar1"), ProgressBar).Value)
            Assert.Equal("فشل التثبيت.", run.Driver.Field("lblStatus").Text)
            Assert.True(run.Driver.Field("btnInstall").Enabled)
            Assert.False(CType(run.Driver.Field("txt_mysql_data_path"), TextBox).ReadOnly)
        End Using
    End Sub

End Class
