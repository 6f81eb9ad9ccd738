''' <summary>
''' Checks Form1 through WindowDriver: the values its fields open with, the warning shown when the
''' install path is blank, and that each browse button fills its own field with the folder picked in
''' its dialog. Each test builds a fresh driver in a Using block, so the window, its work folder and
''' the current folder are undone before the next test.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub OpensWithItsDefaults()
        Using driver As New WindowDriver()
            Assert.Equal("D:\bribetec\", driver.Field("txtInstallPath").Text)
            Assert.Equal("C:\Program Files\MySQL\MySQL Server 5.7", driver.Field("txt_mysql_setup_path").Text)
            Assert.Equal("C:\ProgramData\MySQL\MySQL Server 5.7", driver.Field("txt_mysql_data_path").Text)
            Assert.Equal("MySQL57", driver.Field("txtMySqlServiceName").Text)
            Assert.Equal("3306", driver.Field("txtPort").Text)
        End Using
    End Sub

    <Fact>
    Public Sub InstallWithAnEmptyPathWarnsAndCreatesNothing()
        Using driver As New WindowDriver()
            ' Only spaces, not an empty string, so the warning must come from a check that ignores
            ' whitespace.
            driver.Type("txtInstallPath", "  ")
            driver.Click("btnInstall")
            ' Each entry is a caption, a line feed, then the message text, as the driver records
            ' them; exactly one dialog is expected.
            Assert.Equal({"التثبيت" & vbLf & "يرجى تحديد مسار تثبيت البرنامج."}, driver.Dialogs)
            ' WorkFolder is the current folder, so relative and "C:\..." paths land in it; an
            ' empty listing means the click created nothing.
            Assert.Empty(Directory.GetFileSystemEntries(driver.WorkFolder))
            Assert.True(CType(driver.Field("btnInstall"), Button).Enabled)
        End Using
    End Sub

    <Theory>
    <InlineData("btnBrowse", "txtInstallPath")>
    <InlineData("Button1", "txt_mysql_setup_path")>
    <InlineData("Button2", "txt_mysql_data_path")>
    Public Sub BrowsePutsTheChosenFolderInItsField(button As String, field As String)
        Using driver As New WindowDriver()
            ' The folder is created under WorkFolder so the dialog's tree has a node for
            ' FindFolder to select.
            driver.FolderToChoose = Path.Combine(driver.WorkFolder, "chosen " & field)
            Directory.CreateDirectory(driver.FolderToChoose)
            driver.Click(button)
            Assert.Equal(driver.FolderToChoose, driver.Field(field).Text)
        End Using
    End Sub

End Class
