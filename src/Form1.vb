Imports System.Configuration
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Json
Imports System.ServiceProcess
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient

''' <summary>
''' Installer form that runs one long synchronous sequence when Install is pressed. It reads a JSON
''' manifest, downloads and hash-checks each listed file into app_Files, copies one folder to the C:
''' root and writes version.txt. It then installs fonts and ensures ReportViewer is present. Only
''' when no MySQL server is detected does it download, unpack, initialize, register and configure
''' MySQL 5.7. Finally it rewrites Windows regional settings. All work runs on the UI thread, and
''' most steps log and rethrow so that the button handler's catch decides the outcome.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Locale identifier and LCType values for the kernel32 locale functions declared below.
    ''' </summary>
    Private Const LOCALE_USER_DEFAULT As UInteger = &H400
    Private Const LOCALE_SDECIMAL As UInteger = &HE
    Private Const LOCALE_STHOUSAND As UInteger = &HF
    Private Const LOCALE_SSHORTDATE As UInteger = &H1F
    Private Const LOCALE_SLONGDATE As UInteger = &H20
    Private Const LOCALE_STIMEFORMAT As UInteger = &H1003
    Private Const LOCALE_SDATE As UInteger = &H1D

    ''' <summary>
    ''' Arguments for SendMessageTimeout: broadcast to all top-level windows, the settings-change
    ''' message, and a flag that stops waiting on a window that is not responding.
    ''' </summary>
    Private Const HWND_BROADCAST As Integer = &HFFFF
    Private Const WM_SETTINGCHANGE As UInteger = &H1A
    Private Const SMTO_ABORTIFHUNG As UInteger = &H2

    ''' <summary>
    ''' lParam carries the name of the settings section that changed, and result receives the reply
    ''' slot; every caller in this form passes "Control Panel\International" and ignores result.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SendMessageTimeout(
        hWnd As IntPtr,
        Msg As UInteger,
        wParam As IntPtr,
        ByVal lParam As String,
        flags As UInteger,
        timeout As UInteger,
        ByRef result As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' kernel32 locale query entry point with Unicode marshalling; lpLCData is the output text and
    ''' cchData its capacity in characters.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetLocaleInfo(
        Locale As UInteger,
        LCType As UInteger,
        lpLCData As String,
        cchData As Integer) As Integer
    End Function

    ''' <summary>
    ''' kernel32 locale update entry point with Unicode marshalling and last-error capture.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetLocaleInfo(
        Locale As UInteger,
        LCType As UInteger,
        lpLCData As String) As Integer
    End Function

    ''' <summary>
    ''' Writes system-wide code page, default language and locale values under the HKLM Nls keys,
    ''' which needs administrator rights. Every failure is logged and turned into a False result
    ''' instead of an exception, so the call at the end of installation can never abort the install.
    ''' </summary>
    Private Function SetArabicSaudiSystemLocale() As Boolean
        AddLog("جاري تغيير إعدادات التاريخ المحلية local system الى العربية (المملكة العربية السعودية) ...")

        Try
            ' Opened writable; a missing key comes back as Nothing and is turned into an exception
            ' so the general catch logs it and returns False.
            Using regCodePage = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Nls\CodePage", True)

                If regCodePage Is Nothing Then
                    Throw New Exception("لم يتم العثور على مفتاح CodePage")
                End If

                ' Both code page values are written as REG_SZ strings, not DWORDs.
                regCodePage.SetValue("ACP", "1256", RegistryValueKind.String)
                regCodePage.SetValue("OEMCP", "720", RegistryValueKind.String)

            End Using

            Using regLanguage = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Nls\Language", True)

                If regLanguage Is Nothing Then
                    Throw New Exception("لم يتم العثور على مفتاح Language")
                End If

                regLanguage.SetValue("Default", "0401", RegistryValueKind.String)

            End Using

            Using regLocale = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Nls\Locale", True)

                If regLocale Is Nothing Then
                    Throw New Exception("لم يتم العثور على مفتاح Locale")
                End If

                ' An empty value name targets the key's default value.
                regLocale.SetValue("", "00000401", RegistryValueKind.String)

            End Using

            AddLog("تم تغيير إعدادات التاريخ المحلية local system الى العربية (المملكة العربية السعودية) ...")

            Return True
        Catch ex As UnauthorizedAccessException
            AddErrorLog("لا توجد صلاحيات Administrator لتغيير System Locale." &
                        Environment.NewLine & Environment.NewLine &
                        ex.Message)
            Return False
        Catch ex As Exception
            AddErrorLog("فشل تغيير System Locale:" &
                        Environment.NewLine & Environment.NewLine &
                        ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the current user's short date, long date and date separator in HKCU, then broadcasts
    ''' WM_SETTINGCHANGE so running programs can reload them. A missing International key returns
    ''' False without any log line; other errors are logged and return False.
    ''' </summary>
    Private Function SetUSDateFormat() As Boolean
        AddLog("جاري تغيير تنسيق التاريخ الى yyyy/MM/dd ...")
        Try
            Using reg = Registry.CurrentUser.OpenSubKey("Control Panel\International", True)

                If reg Is Nothing Then Return False

                ' With this pattern, day 5 of month 3 renders in short form as the four-digit year
                ' followed by /03/05.
                reg.SetValue("sShortDate", "yyyy/MM/dd", RegistryValueKind.String)
                reg.SetValue("sLongDate", "dddd, MMMM d, yyyy", RegistryValueKind.String)
                reg.SetValue("sDate", "/", RegistryValueKind.String)

            End Using

            ' result only receives the broadcast reply; the method reports success whatever
            ' SendMessageTimeout returns.
            Dim result As IntPtr = IntPtr.Zero

            ' The 5000 ms timeout and abort-if-hung flag bound how long the broadcast can hold the
            ' UI thread.
            SendMessageTimeout(
            New IntPtr(HWND_BROADCAST),
            WM_SETTINGCHANGE,
            IntPtr.Zero,
            "Control Panel\International",
            SMTO_ABORTIFHUNG,
            5000,
            result
        )
            AddLog("تم تغيير تنسيق التاريخ الى yyyy/MM/dd .")

            Return True
        Catch ex As Exception
            AddErrorLog("فشل تنسيق التاريخ الى yyyy/MM/dd : " & Environment.NewLine & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a small globalization answer file to the temp folder and hands it to control.exe
    ''' intl.cpl with /f:, asking for the en-US user locale on the current user with all settings
    ''' reset. It waits for control.exe to exit, pauses one second, broadcasts the change and
    ''' deletes the file. Every failure is logged and swallowed, so the caller always continues.
    ''' </summary>
    Private Sub SetWindowsRegionalFormatUS()
        AddLog("جاري تغيير Regional Format الى English (United States) ...")
        Dim xmlPath As String = System.IO.Path.Combine(
        System.IO.Path.GetTempPath(),
        "SetRegionalFormatUS.xml")

        Try
            ' ResetAllSettings="true" is part of the answer file; SetUSDateFormat runs right after
            ' this in the install sequence, so its HKCU date values are written after this reset.
            Dim xml As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<gs:GlobalizationServices xmlns:gs=""urn:longhornGlobalizationUnattend"">" &
            "    <gs:UserList>" &
            "        <gs:User UserID=""Current"" />" &
            "    </gs:UserList>" &
            "    <gs:UserLocale>" &
            "        <gs:Locale Name=""en-US"" SetAsCurrent=""true"" ResetAllSettings=""true"" />" &
            "    </gs:UserLocale>" &
            "</gs:GlobalizationServices>"

            ' Encoding.UTF8 writes a byte-order mark here, unlike the no-BOM encoding used for
            ' my.ini.
            System.IO.File.WriteAllText(xmlPath, xml, System.Text.Encoding.UTF8)
            Dim controlPath As String =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "control.exe")

            Dim psi As New ProcessStartInfo()
            psi.FileName = controlPath
            ' Argument shape is intl.cpl,,/f:"<temp path>"; the path is quoted because the temp
            ' folder can contain spaces.
            psi.Arguments = "intl.cpl,,/f:""" & xmlPath & """"
            ' ShellExecute is used so WindowStyle.Hidden applies; CreateNoWindow has no effect
            ' when UseShellExecute is True.
            psi.UseShellExecute = True
            psi.CreateNoWindow = False
            psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden

            Dim proc As Process = System.Diagnostics.Process.Start(psi)

            ' Process.Start can return Nothing under ShellExecute when no new process is created,
            ' so WaitForExit is guarded.
            If proc IsNot Nothing Then
                proc.WaitForExit()
            End If

            System.Threading.Thread.Sleep(1000)

            BroadcastSettingChange()

            ' Delete errors are ignored; a leftover temp file does not change the outcome.
            Try
                File.Delete(xmlPath)
            Catch
            End Try
            AddLog("تم تغيير Regional Format الى English (United States) .")
        Catch ex As Exception
            AddErrorLog(
            "فشل تغيير Regional Format إلى English (United States)." & vbCrLf & vbCrLf &
            ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Same broadcast as in SetUSDateFormat: tells top-level windows that the International
    ''' settings changed, with a 5000 ms timeout and the reply ignored.
    ''' </summary>
    Private Sub BroadcastSettingChange()

        Dim result As IntPtr = IntPtr.Zero

        SendMessageTimeout(
            New IntPtr(HWND_BROADCAST),
            WM_SETTINGCHANGE,
            IntPtr.Zero,
            "Control Panel\International",
            SMTO_ABORTIFHUNG,
            5000,
            result
        )

    End Sub

    ''' <summary>
    ''' Recursively copies every file and subfolder of sourceFolder into destinationFolder, creating
    ''' folders as needed and overwriting same-named files. Files already in the destination but
    ''' absent from the source are left in place. A missing source throws, and because the button
    ''' handler calls this without its own try, that aborts the whole install.
    ''' </summary>
    Private Sub CopyFolder(sourceFolder As String, destinationFolder As String)

        If Not Directory.Exists(sourceFolder) Then
            Throw New Exception(
            "المجلد المطلوب نسخه غير موجود:" &
            Environment.NewLine &
            sourceFolder
        )
        End If

        If Not Directory.Exists(destinationFolder) Then
            Directory.CreateDirectory(destinationFolder)
        End If

        ' Files are copied before recursing into subfolders; a failure midway leaves a partly
        ' copied tree with no rollback.
        For Each filePath In Directory.GetFiles(sourceFolder)

            Dim fileName = Path.GetFileName(filePath)
            Dim destinationFilePath = Path.Combine(destinationFolder, fileName)

            File.Copy(filePath, destinationFilePath, True)

        Next

        For Each folderPath In Directory.GetDirectories(sourceFolder)

            Dim folderName = Path.GetFileName(folderPath)
            Dim destinationFolderPath = Path.Combine(destinationFolder, folderName)

            CopyFolder(folderPath, destinationFolderPath)

        Next

    End Sub


    ''' <summary>
    ''' Builds a query suffix from the local clock, always starting with '?', in the form
    ''' ?yyyy-MM-dd-HH-mm-ss. Appending it makes each request URL differ by the second, which
    ''' defeats HTTP caches keyed on the URL.
    ''' </summary>
    Private Function Get_TimeStamp_To_url() As String
        Return "?" & Format(Now(), "yyyy-MM-dd-HH-mm-ss")
    End Function

    ''' <summary>
    ''' Fetches &lt;fileUrl&gt;.sha256 and returns its first whitespace-separated token in lower
    ''' case, after checking that it is 64 characters long. Any failure is logged and rethrown, so a
    ''' missing or malformed hash file stops the calling download before the payload is requested.
    ''' </summary>
    Private Function DownloadRemoteSHA256(fileUrl As String) As String

        Try

            ' For a fileUrl ending in a.zip, the request targets a.zip.sha256 followed by the
            ' ?timestamp suffix; callers pass the URL before adding their own suffix.
            Dim shaUrl As String = fileUrl & ".sha256" & Get_TimeStamp_To_url()

            AddLog("جاري قراءة SHA256 من السيرفر:")
            AddLog(shaUrl)

            ' ServicePointManager.SecurityProtocol is process-wide; it is reassigned to TLS 1.2
            ' before each request in this form.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using wc As New WebClient()

                ' WebClient sends no User-Agent by default; a browser-like value is supplied on
                ' every request in this form.
                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/5.0")

                Dim shaContent As String = wc.DownloadString(shaUrl)

                If String.IsNullOrWhiteSpace(shaContent) Then
                    Throw New Exception("ملف SHA256 الموجود على السيرفر فارغ.")
                End If

                ' Example: content of 64 hex characters, a space, a file name and a line break is
                ' trimmed and split on spaces, tabs and line breaks, so element 0 is the hash and
                ' the name is discarded. Whitespace-only content was already rejected, so element
                ' 0 exists.
                Dim remoteSha As String =
                shaContent.Trim().Split(
                    New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf},
                    StringSplitOptions.RemoveEmptyEntries
                )(0)

                ' Only the length is checked, not the character set.
                If remoteSha.Length <> 64 Then
                    Throw New Exception("قيمة SHA256 الموجودة على السيرفر غير صحيحة.")
                End If

                AddLog("SHA256 من السيرفر:")
                AddLog(remoteSha)

                ' Lower-cased for consistent logging; callers still compare with
                ' OrdinalIgnoreCase.
                Return remoteSha.ToLowerInvariant()

            End Using

        Catch ex As Exception

            AddErrorLog("فشل قراءة SHA256 من السيرفر.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Appends a timestamped line to the log. Calls from another thread are re-dispatched to the UI
    ''' thread through Invoke, which blocks until the append finishes. Application.DoEvents then
    ''' lets the form repaint during the long synchronous install.
    ''' </summary>
    Private Sub AddLog(message As String)

        If rtbLog.InvokeRequired Then
            ' Invoke re-enters AddLog on the UI thread, where InvokeRequired is False, so the
            ' recursion ends after one hop.
            rtbLog.Invoke(Sub() AddLog(message))
            Return
        End If

        Dim line As String =
        "[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " &
        message

        rtbLog.AppendText(line & Environment.NewLine)
        ' Moving the caret to the end before ScrollToCaret keeps the newest line in view.
        rtbLog.SelectionStart = rtbLog.TextLength
        rtbLog.ScrollToCaret()
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Same as AddLog but tags the line with [ERROR]; callers usually log a short message and then
    ''' ex.ToString() in a second call, giving two timestamped lines.
    ''' </summary>
    Private Sub AddErrorLog(message As String)

        If rtbLog.InvokeRequired Then
            rtbLog.Invoke(Sub() AddErrorLog(message))
            Return
        End If

        Dim line As String =
        "[" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] [ERROR] " &
        message

        rtbLog.AppendText(line & Environment.NewLine)
        rtbLog.SelectionStart = rtbLog.TextLength
        rtbLog.ScrollToCaret()
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Writes the label without an InvokeRequired check, so it must run on the UI thread; the
    ''' message is mirrored into the log, and AddLog's DoEvents repaints the label.
    ''' </summary>
    Private Sub SetStatus(message As String)

        lblStatus.Text = message
        AddLog(message)

    End Sub

    ''' <summary>
    ''' Runs three detection passes in order and stops at the first hit. The first looks for Windows
    ''' services whose image path contains mysqld.exe, queried through WMI. The second looks for
    ''' uninstall entries whose DisplayName contains "MySQL Server". The third searches recursively
    ''' for mysqld.exe under four fixed folders. A WMI failure only logs and falls through to the
    ''' next pass. Any other exception shows a message box and returns True, so an uncertain result
    ''' makes the installer skip every MySQL step.
    ''' </summary>
    Private Function IsAnyMySqlServerInstalled() As Boolean

        Try

            Try

                ' PathName IS NOT NULL drops services without an image path in the query itself;
                ' the empty check in the loop still guards empty strings.
                Dim query As String =
                "SELECT Name, DisplayName, PathName " &
                "FROM Win32_Service " &
                "WHERE PathName IS NOT NULL"

                Using searcher As New System.Management.ManagementObjectSearcher(query)

                    For Each obj As System.Management.ManagementObject In searcher.Get()

                        Dim pathName As String =
                        Convert.ToString(obj("PathName"))

                        If String.IsNullOrEmpty(pathName) Then
                            Continue For
                        End If

                        ' Case-insensitive substring match, so quoted image paths followed by
                        ' options such as --defaults-file still match.
                        If pathName.IndexOf("mysqld.exe", StringComparison.OrdinalIgnoreCase) >= 0 Then

                            AddLog("تم العثور على MySQL Server من خلال Windows Service.")
                            AddLog("Service: " & Convert.ToString(obj("Name")))
                            AddLog("Display Name: " & Convert.ToString(obj("DisplayName")))
                            AddLog("Path: " & pathName)

                            Return True

                        End If

                    Next

                End Using

            Catch ex As Exception

                AddLog("تعذر فحص Windows Services باستخدام WMI.")
                AddLog(ex.Message)

            End Try

            ' Both paths are scanned; from a 64-bit process this covers native and 32-bit
            ' uninstall entries.
            Dim uninstallKeys As String() =
        {
            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall",
            "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
        }

            For Each keyPath In uninstallKeys

                Using rootKey = Registry.LocalMachine.OpenSubKey(keyPath)

                    If rootKey Is Nothing Then
                        Continue For
                    End If

                    For Each subKeyName In rootKey.GetSubKeyNames()

                        Using subKey = rootKey.OpenSubKey(subKeyName)

                            If subKey Is Nothing Then
                                Continue For
                            End If

                            Dim displayName As String =
                        Convert.ToString(subKey.GetValue("DisplayName", ""))

                            If String.IsNullOrEmpty(displayName) Then
                                Continue For
                            End If

                            ' Substring match, so display names that add a version or edition
                            ' around "MySQL Server" also count.
                            If displayName.IndexOf("MySQL Server", StringComparison.OrdinalIgnoreCase) >= 0 Then

                                AddLog("تم العثور على MySQL Server في البرامج المثبتة.")
                                AddLog("DisplayName: " & displayName)

                                Return True

                            End If

                        End Using

                    Next

                End Using

            Next

            ' Fixed folders only; a server installed elsewhere that has neither a service nor an
            ' uninstall entry is not detected.
            Dim commonPaths As String() =
        {
            "C:\Program Files\MySQL",
            "C:\Program Files (x86)\MySQL",
            "C:\MySQL",
            "C:\mysql"
        }

            For Each basePath In commonPaths

                If Not Directory.Exists(basePath) Then
                    Continue For
                End If

                ' AllDirectories walks the whole tree and throws on an unreadable subfolder; that
                ' exception reaches the outer catch and yields True.
                Dim foundFiles As String() =
                Directory.GetFiles(
                basePath,
                "mysqld.exe",
                SearchOption.AllDirectories
            )

                If foundFiles.Length > 0 Then

                    AddLog("تم العثور على mysqld.exe.")
                    AddLog(foundFiles(0))

                    Return True

                End If

            Next

            AddLog("لم يتم العثور على MySQL Server مثبت على الجهاز.")

            Return False

        Catch ex As Exception

            MessageBox.Show(
            "حدث خطأ أثناء التحقق من وجود MySQL Server:" &
            Environment.NewLine &
            Environment.NewLine &
            ex.Message,
            "MySQL",
            MessageBoxButtons.OK,
            MessageBoxIcon.Exclamation
        )

            ' Returning True on error sends the caller down the skip branch, so no MySQL download,
            ' service or account change follows a failed check.
            Return True

        End Try

    End Function


    ''' <summary>
    ''' Chooses the x64 or x86 archive URL from appSettings by operating system bitness, not process
    ''' bitness; a missing key yields Nothing, which DownloadMySql57 rejects.
    ''' </summary>
    Private Function GetMySql57Url() As String

        If Environment.Is64BitOperatingSystem Then

            Return ConfigurationManager.AppSettings("MySql57X64Url")

        End If

        Return ConfigurationManager.AppSettings("MySql57X86Url")

    End Function

    ''' <summary>
    ''' Returns a local path to the MySQL 5.7.44 zip in requirementsPath. An existing file is reused
    ''' only when its SHA-256 matches the remote .sha256 value. Otherwise the archive is downloaded
    ''' to a .download temp file and checked for size and hash before it replaces the final file.
    ''' The final name therefore never receives an unverified archive from this method. Every
    ''' failure is logged and rethrown.
    ''' </summary>
    Private Function DownloadMySql57(requirementsPath As String) As String

        Try

            Dim mysqlUrl As String = GetMySql57Url()

            If String.IsNullOrEmpty(mysqlUrl) Then
                Throw New Exception("لم يتم تحديد رابط MySQL Server 5.7.44 في App.config.")
            End If

            AddLog("جاري حساب SHA256 لملف MySQL الموجود على السيرفر...")

            ' The expected hash is requested before the timestamp suffix is appended, so the
            ' .sha256 URL is built from the plain archive URL.
            Dim expectedSha As String =
            DownloadRemoteSHA256(mysqlUrl)

            Dim mysqlFileName As String

            ' The local name follows OS bitness, in step with GetMySql57Url, so an archive for the
            ' other architecture is never picked up by name.
            If Environment.Is64BitOperatingSystem Then
                mysqlFileName = "mysql-5.7.44-winx64.zip"
            Else
                mysqlFileName = "mysql-5.7.44-win32.zip"
            End If

            ' DownloadRemoteSHA256 throws rather than returning empty, so this is a second guard.
            If String.IsNullOrEmpty(expectedSha) Then
                Throw New Exception("لم يتم تحديد SHA256 الخاص بملف MySQL ")
            End If

            If Not Directory.Exists(requirementsPath) Then
                Directory.CreateDirectory(requirementsPath)
                AddLog("تم إنشاء مجلد Requirements.")
            End If
            ' The timestamp is appended only to the archive download request.
            mysqlUrl &= Get_TimeStamp_To_url()
            Dim destinationFile As String =
            Path.Combine(requirementsPath, mysqlFileName)

            AddLog("ملف MySQL المطلوب:")
            AddLog(mysqlFileName)

            AddLog("مسار ملف MySQL:")
            AddLog(destinationFile)

            If File.Exists(destinationFile) Then

                AddLog("تم العثور على ملف MySQL محلياً.")
                AddLog("جاري التحقق من SHA256...")

                Dim existingSha As String =
                FileHelper.CalculateSHA256(destinationFile)

                AddLog("SHA256 المحلي:")
                AddLog(existingSha)

                AddLog("SHA256 المتوقع:")
                AddLog(expectedSha)

                ' Cache hit: apart from the small hash file, nothing is transferred.
                If String.Equals(existingSha, expectedSha, StringComparison.OrdinalIgnoreCase) Then

                    AddLog("ملف MySQL سليم وSHA256 مطابق.")
                    AddLog("لن يتم تنزيل MySQL مرة أخرى.")

                    Return destinationFile

                End If

                AddLog("ملف MySQL موجود ولكن SHA256 غير مطابق.")
                AddLog("سيتم تنزيل نسخة جديدة.")

                ' A failed delete is only logged; the Delete before Move further down tries again
                ' and throws if the file is still locked.
                Try
                    File.Delete(destinationFile)
                Catch ex As Exception
                    AddLog("تعذر حذف ملف MySQL القديم.")
                    AddLog(ex.Message)
                End Try

            Else

                AddLog("ملف MySQL غير موجود محلياً.")
                AddLog("سيتم تنزيل MySQL من السيرفر.")

            End If

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            AddLog("رابط MySQL:")
            AddLog(mysqlUrl)

            AddLog("بدء تنزيل MySQL Server 5.7.44...")

            ' Example: Requirements\mysql-5.7.44-winx64.zip downloads into
            ' mysql-5.7.44-winx64.zip.download, so an interrupted transfer never leaves a partial
            ' file under the final name.
            Dim tempFile As String = destinationFile & ".download"

            ' A leftover temp file from an earlier aborted run is removed first, ignoring failure.
            If File.Exists(tempFile) Then
                Try
                    File.Delete(tempFile)
                Catch
                End Try
            End If

            Using wc As New WebClient()

                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/5.0")

                ' Synchronous download on the UI thread; no DoEvents runs during the transfer, so
                ' the window does not repaint until it finishes.
                wc.DownloadFile(
                mysqlUrl,
                tempFile
            )

            End Using

            If Not File.Exists(tempFile) Then
                Throw New Exception("فشل تنزيل ملف MySQL.")
            End If

            Dim downloadedFileInfo As New FileInfo(tempFile)

            ' A zero-length result is deleted and rejected before hashing.
            If downloadedFileInfo.Length = 0 Then

                Try
                    File.Delete(tempFile)
                Catch
                End Try

                Throw New Exception("ملف MySQL الذي تم تنزيله فارغ.")

            End If

            AddLog("اكتمل تنزيل MySQL.")
            AddLog("جاري التحقق من SHA256 للملف الذي تم تنزيله...")

            Dim downloadedSha As String =
            FileHelper.CalculateSHA256(tempFile)

            AddLog("SHA256 للملف الذي تم تنزيله:")
            AddLog(downloadedSha)

            AddLog("SHA256 للملف الموجود على السيرفر:")
            AddLog(expectedSha)

            If Not String.Equals(
            downloadedSha,
            expectedSha,
            StringComparison.OrdinalIgnoreCase
        ) Then

                Try
                    File.Delete(tempFile)
                Catch
                End Try

                Throw New Exception(
                "ملف MySQL الذي تم تنزيله لا يطابق الملف الموجود على السيرفر."
            )

            End If

            AddLog("تم التحقق من SHA256 بنجاح.")

            ' File.Move on the .NET Framework throws if the target exists, so the old file is
            ' deleted first.
            If File.Exists(destinationFile) Then
                File.Delete(destinationFile)
            End If

            File.Move(
            tempFile,
            destinationFile
        )

            AddLog("تم حفظ ملف MySQL في:")
            AddLog(destinationFile)

            Return destinationFile

        Catch ex As Exception

            AddErrorLog("فشل تجهيز ملف MySQL Server 5.7.44.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Function


    ''' <summary>
    ''' Unpacks the zip into a fresh %TEMP%\MySQL57_Extract folder with SharpZipLib's streaming
    ''' reader, rejecting any entry whose resolved path leaves that folder. It then finds the first
    ''' mysqld.exe, treats that file's grandparent folder as the MySQL root, empties installPath and
    ''' copies the root's contents into it. Finally it requires installPath\bin\mysqld.exe and
    ''' returns installPath. The temp extraction folder stays on disk after success.
    ''' </summary>
    Private Function ExtractMySql57(
    zipPath As String,
    installPath As String
) As String

        Try

            If Not File.Exists(zipPath) Then
                Throw New Exception(
                "ملف MySQL ZIP غير موجود:" &
                Environment.NewLine &
                zipPath
            )
            End If

            AddLog("بدء فك ضغط MySQL Server 5.7.44...")

            Dim extractTempPath As String =
            Path.Combine(
                Path.GetTempPath(),
                "MySQL57_Extract"
            )

            ' Deleted recursively so that files left by a previous run cannot be picked up by the
            ' mysqld.exe search.
            If Directory.Exists(extractTempPath) Then

                AddLog("حذف مجلد فك الضغط القديم.")

                Directory.Delete(
                extractTempPath,
                True
            )

            End If

            Directory.CreateDirectory(extractTempPath)

            AddLog("مجلد فك الضغط: " & extractTempPath)

            Using zipStream As New ZipInputStream(
            File.OpenRead(zipPath)
        )

                ' ZipInputStream reads entries sequentially; each entry's data is consumed through
                ' Read before GetNextEntry moves to the next one.
                Dim entry As ZipEntry = zipStream.GetNextEntry()

                Do While entry IsNot Nothing

                    If Not String.IsNullOrEmpty(entry.Name) Then

                        ' Zip entry names use forward slashes; converting them lets Path.Combine
                        ' and the containment check work with Windows separators.
                        Dim entryRelativePath As String =
                        entry.Name.Replace("/"c, "\"c)

                        Dim outputPath As String =
                        Path.Combine(
                            extractTempPath,
                            entryRelativePath
                        )

                        ' An entry named ../x, or one with an absolute path that Path.Combine
                        ' returns unchanged, resolves outside extractTempPath and aborts the whole
                        ' extraction rather than being skipped.
                        If Not IsPathInsideFolder(outputPath, extractTempPath) Then
                            Throw New Exception(
                            "مسار ملف داخل ZIP خارج مجلد فك الضغط: " &
                            entry.Name
                        )
                        End If

                        ' Directory entries only create folders; file entries also create their
                        ' parent folder, since an archive need not contain separate directory
                        ' entries.
                        If entry.IsFile Then

                            Dim entryDirectory As String =
                            Path.GetDirectoryName(outputPath)

                            If Not Directory.Exists(entryDirectory) Then
                                Directory.CreateDirectory(entryDirectory)
                            End If

                            Using outputStream As New FileStream(
                            outputPath,
                            FileMode.Create,
                            FileAccess.Write
                        )

                                ' 8 KB copy buffer; Read returns 0 at the end of the current
                                ' entry's data.
                                Dim buffer(8191) As Byte
                                Dim bytesRead As Integer

                                Do
                                    bytesRead = zipStream.Read(
                                    buffer,
                                    0,
                                    buffer.Length
                                )

                                    If bytesRead <= 0 Then Exit Do

                                    outputStream.Write(
                                    buffer,
                                    0,
                                    bytesRead
                                )
                                Loop

                            End Using

                        Else

                            If Not Directory.Exists(outputPath) Then
                                Directory.CreateDirectory(outputPath)
                            End If

                        End If

                    End If

                    entry = zipStream.GetNextEntry()
                    ' Pumps messages once per entry so the window stays responsive during
                    ' extraction.
                    Application.DoEvents()

                Loop

            End Using

            AddLog("اكتمل فك ضغط MySQL.")

            Dim foundMySqldFiles As String() =
            Directory.GetFiles(
            extractTempPath,
            "mysqld.exe",
            SearchOption.AllDirectories
        )

            If foundMySqldFiles.Length = 0 Then
                Throw New Exception(
                "تم فك الضغط ولكن لم يتم العثور على mysqld.exe."
            )
            End If

            AddLog("تم العثور على mysqld.exe:")
            AddLog(foundMySqldFiles(0))

            ' Example: extractTempPath\mysql-5.7.44-winx64\bin\mysqld.exe gives the root
            ' extractTempPath\mysql-5.7.44-winx64; when several mysqld.exe files exist, the first
            ' returned by GetFiles is used.
            Dim foundMySqlRoot As String =
            Path.GetDirectoryName(
            Path.GetDirectoryName(
                foundMySqldFiles(0)
            )
        )

            AddLog("مجلد MySQL المستخرج:")
            AddLog(foundMySqlRoot)

            ' Any existing installPath is deleted recursively before copying, so its previous
            ' contents are lost; a locked file makes Delete throw and aborts the install.
            If Directory.Exists(installPath) Then

                AddLog("حذف مجلد MySQL السابق:")
                AddLog(installPath)

                Directory.Delete(
                installPath,
                True
            )

            End If

            Directory.CreateDirectory(installPath)

            AddLog("نسخ ملفات MySQL إلى:")
            AddLog(installPath)

            ' Copies the root's children rather than the root folder itself, so bin lands directly
            ' under installPath.
            CopyDirectoryContents(
            foundMySqlRoot,
            installPath
        )

            Dim mysqldPath As String =
            Path.Combine(
                installPath,
                "bin",
                "mysqld.exe"
            )

            If Not File.Exists(mysqldPath) Then
                Throw New Exception(
                "فشل استخراج MySQL." & Environment.NewLine &
                mysqldPath
            )
            End If

            AddLog("تم تثبيت ملفات MySQL بنجاح.")
            AddLog("mysqld.exe: " & mysqldPath)

            Return installPath

        Catch ex As Exception

            AddErrorLog("فشل فك ضغط MySQL.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Writes my.ini into the data directory with basedir, datadir, port, bind address and utf8
    ''' settings for server and client. In the install sequence it runs after the empty-folder check
    ''' and InitializeMySql. It runs before CreateMySqlService, which registers the service with
    ''' this file as --defaults-file.
    ''' </summary>
    Private Sub CreateMySqlIni(
    installPath As String,
    dataPath As String,
    port As Integer
)

        Try

            Dim myIniPath As String =
            System.IO.Path.Combine(
                dataPath,
                "my.ini"
            )

            AddLog("جاري إنشاء my.ini:")
            AddLog(myIniPath)

            Dim content As New Text.StringBuilder()

            content.AppendLine("[mysqld]")
            ' Paths are quoted so folders with spaces, such as C:\Program Files\MySQL\MySQL Server
            ' 5.7, are read as one value.
            content.AppendLine("basedir=""" & installPath & """")
            content.AppendLine("datadir=""" & dataPath & """")
            content.AppendLine("port=" & port.ToString())
            content.AppendLine("bind-address=0.0.0.0")
            content.AppendLine("character-set-server=utf8")
            content.AppendLine("collation-server=utf8_bin")
            content.AppendLine("default-storage-engine=INNODB")
            ' An empty sql-mode value clears all SQL modes for the server.
            content.AppendLine("sql-mode=")
            content.AppendLine("init-connect='SET NAMES utf8'")
            content.AppendLine()
            content.AppendLine("[client]")
            content.AppendLine("port=" & port.ToString())
            content.AppendLine("default-character-set=utf8")

            ' Written without a byte-order mark, so the file begins directly with the [mysqld]
            ' header bytes.
            Dim utf8NoBom As New System.Text.UTF8Encoding(False)

            System.IO.File.WriteAllText(
            myIniPath,
            content.ToString(),
            utf8NoBom
        )

            AddLog("تم إنشاء my.ini بنجاح.")
            AddLog("MySQL Port = " & port.ToString())
            AddLog("Bind Address = 127.0.0.1")

        Catch ex As Exception

            AddErrorLog("فشل إنشاء my.ini.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Runs mysqld --initialize-insecure against basedir and datadir, creating the system tables
    ''' with a root@localhost account that has an empty password. ConfigureRootUser relies on that
    ''' empty password later. Output and error text are logged, and a non-zero exit code throws with
    ''' the error text.
    ''' </summary>
    Private Sub InitializeMySql(
    installPath As String,
    dataPath As String
)

        Try

            AddLog("جاري تهيئة MySQL Data Directory...")

            Dim mysqldPath As String =
            System.IO.Path.Combine(
                installPath,
                "bin",
                "mysqld.exe"
            )

            If Not System.IO.File.Exists(mysqldPath) Then
                Throw New Exception(
                "لم يتم العثور على mysqld.exe:" &
                Environment.NewLine &
                mysqldPath
            )
            End If

            Dim initializeArguments As String =
            "--initialize-insecure" &
            " --basedir=""" & installPath & """" &
            " --datadir=""" & dataPath & """"

            AddLog("تشغيل mysqld للتهيئة.")
            AddLog(
            mysqldPath &
            " " &
            initializeArguments
        )

            Using proc As New Process()

                proc.StartInfo.FileName = mysqldPath
                proc.StartInfo.Arguments = initializeArguments
                proc.StartInfo.UseShellExecute = False
                proc.StartInfo.CreateNoWindow = True
                proc.StartInfo.RedirectStandardOutput = True
                proc.StartInfo.RedirectStandardError = True

                proc.Start()

                ' Both streams are read to the end before WaitForExit, so the exit code is checked
                ' only after all output has been captured.
                Dim output As String =
                proc.StandardOutput.ReadToEnd()

                Dim errorOutput As String =
                proc.StandardError.ReadToEnd()

                proc.WaitForExit()

                ' Non-empty error output alone does not fail the step; only the exit code decides.
                If output.Trim() <> "" Then
                    AddLog("MySQL Initialize Output:")
                    AddLog(output)
                End If

                If errorOutput.Trim() <> "" Then
                    AddLog("MySQL Initialize Error Output:")
                    AddLog(errorOutput)
                End If

                If proc.ExitCode <> 0 Then
                    Throw New Exception(
                    "فشل تهيئة MySQL." &
                    Environment.NewLine &
                    errorOutput
                )
                End If

            End Using

            AddLog("تمت تهيئة MySQL بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل تهيئة MySQL.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Runs icacls to grant SYSTEM and Administrators full control on the data directory, inherited
    ''' by files (OI) and subfolders (CI). /T applies the change recursively and /C continues past
    ''' per-file errors. A non-zero exit code throws. In the install sequence this runs on the
    ''' still-empty folder before initialization, so the files created later inherit the grants.
    ''' </summary>
    Private Sub SetMySqlDataPermissions(dataPath As String)
        Try

            AddLog("جاري ضبط صلاحيات MySQL Data Directory...")

            Using proc As New Process()

                proc.StartInfo.FileName = "icacls.exe"

                ' Example with the default data path: "C:\ProgramData\MySQL\MySQL Server 5.7"
                ' /grant SYSTEM:(OI)(CI)F /grant Administrators:(OI)(CI)F /T /C.
                proc.StartInfo.Arguments =
                    """" & dataPath & """ " &
                    "/grant SYSTEM:(OI)(CI)F " &
                    "/grant Administrators:(OI)(CI)F " &
                    "/T /C"

                proc.StartInfo.UseShellExecute = False
                proc.StartInfo.CreateNoWindow = True
                proc.StartInfo.RedirectStandardOutput = True
                proc.StartInfo.RedirectStandardError = True

                proc.Start()

                Dim output As String = proc.StandardOutput.ReadToEnd()
                Dim errorOutput As String = proc.StandardError.ReadToEnd()

                proc.WaitForExit()

                If output.Trim() <> "" Then
                    AddLog(output)
                End If

                If errorOutput.Trim() <> "" Then
                    AddLog(errorOutput)
                End If

                If proc.ExitCode <> 0 Then
                    Throw New Exception(
                    "فشل ضبط صلاحيات MySQL Data Directory."
                )
                End If

            End Using

            AddLog("تم ضبط صلاحيات MySQL بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل ضبط صلاحيات MySQL.")
            AddErrorLog(ex.ToString())

            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Registers a Windows service by running mysqld --install &lt;name&gt;
    ''' --defaults-file=&lt;data path&gt;\my.ini. The my.ini path is read from txt_mysql_data_path
    ''' rather than passed in, so it must be the folder given to CreateMySqlIni for the service to
    ''' find its configuration. Double quotes are stripped from the name so it stays inside its
    ''' quoted argument.
    ''' </summary>
    Private Sub CreateMySqlService(
    installPath As String,
    serviceName As String
)

        Try

            AddLog(
            "جاري إنشاء خدمة MySQL: " &
            serviceName
        )

            Dim mysqldPath As String =
            System.IO.Path.Combine(
                installPath,
                "bin",
                "mysqld.exe"
            )

            Dim myIniPath As String =
            System.IO.Path.Combine(
                Me.txt_mysql_data_path.Text.Trim(),
                "my.ini"
            )

            Using proc As New Process()

                proc.StartInfo.FileName = mysqldPath

                ' Example with the defaults: --install "MySQL57"
                ' --defaults-file="C:\ProgramData\MySQL\MySQL Server 5.7\my.ini".
                proc.StartInfo.Arguments =
                "--install """ &
                serviceName.Replace("""", "") &
                """ --defaults-file=""" &
                myIniPath &
                """"

                proc.StartInfo.UseShellExecute = False
                proc.StartInfo.CreateNoWindow = True
                proc.StartInfo.RedirectStandardOutput = True
                proc.StartInfo.RedirectStandardError = True

                proc.Start()

                Dim output As String =
                proc.StandardOutput.ReadToEnd()

                Dim errorOutput As String =
                proc.StandardError.ReadToEnd()

                proc.WaitForExit()

                If output.Trim() <> "" Then
                    AddLog(output)
                End If

                If errorOutput.Trim() <> "" Then
                    AddLog(errorOutput)
                End If

                If proc.ExitCode <> 0 Then
                    Throw New Exception(
                    "فشل إنشاء خدمة MySQL." &
                    Environment.NewLine &
                    errorOutput
                )
                End If

            End Using

            AddLog("تم إنشاء خدمة MySQL بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل إنشاء خدمة MySQL.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Starts the named service unless it is already running, and waits up to 30 seconds for the
    ''' Running state. A timeout or an unknown service name surfaces as an exception, which is
    ''' logged and rethrown.
    ''' </summary>
    Private Sub StartMySqlService(serviceName As String)

        Try

            AddLog(
            "جاري تشغيل خدمة MySQL: " &
            serviceName
        )

            Using controller As New ServiceProcess.ServiceController(
            serviceName
        )

                ' A service already running under this name is left alone; Exit Sub inside Using
                ' still disposes the controller, and the success line is not logged.
                If controller.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    AddLog("خدمة MySQL تعمل بالفعل.")
                    Exit Sub
                End If

                controller.Start()
                controller.WaitForStatus(
                ServiceProcess.ServiceControllerStatus.Running,
                TimeSpan.FromSeconds(30)
            )

            End Using

            AddLog("تم تشغيل خدمة MySQL بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل تشغيل خدمة MySQL.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub
    ''' <summary>
    ''' Opens a connection from the given string and runs sql as a non-query with a 30-second
    ''' timeout. The SQL text is written to the log before it runs, and failures are logged and
    ''' rethrown.
    ''' </summary>
    Private Sub ExecuteMySqlCommand(
    connectionString As String,
    sql As String
)

        Try

            AddLog("تنفيذ أمر MySQL:")
            AddLog(sql)

            Using conn As New MySqlConnection(connectionString)

                conn.Open()

                Using cmd As New MySqlCommand(sql, conn)

                    cmd.CommandTimeout = 30
                    cmd.ExecuteNonQuery()

                End Using

            End Using

            AddLog("تم تنفيذ أمر MySQL بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل تنفيذ أمر MySQL.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Accepts only letters, digits, underscore and hyphen; null, empty or whitespace-only names
    ''' fail. Callers depend on this because the name is placed directly inside single quotes in
    ''' CREATE USER, ALTER USER and GRANT statements. Example: app_user-1 passes, a'b fails.
    ''' Char.IsLetterOrDigit also accepts non-ASCII letters and digits.
    ''' </summary>
    Private Function IsValidMySqlUserName(userName As String) As Boolean

        If String.IsNullOrWhiteSpace(userName) Then
            Return False
        End If

        For Each ch As Char In userName

            If Not Char.IsLetterOrDigit(ch) AndAlso
           ch <> "_"c AndAlso
           ch <> "-"c Then

                Return False

            End If

        Next

        Return True

    End Function

    Private Sub ConfigureRootUser(
    port As Integer,
    rootPassword As String
)

        Try

            AddLog("جاري إعداد حساب root@localhost...")

            Dim builder As New MySqlConnectionStringBuilder()

            builder.Server = "localhost"
            builder.Port = CUInt(port)
            builder.UserID = "root"
            builder.Password = ""
            builder.CharacterSet = "utf8"
            builder.ConnectionTimeout = 10

            Using conn As New MySqlConnection(builder.ConnectionString)

                conn.Open()

                AddLog("تم الاتصال بـ root@localhost بدون كلمة مرور.")

                ' The password goes through MySqlHelper.EscapeString, so quotes inside it do not
                ' end the SQL string literal early.
                Dim sql As String =
                "ALTER USER 'root'@'localhost' IDENTIFIED BY '" &
                MySqlHelper.EscapeString(rootPassword) &
                "';"

                Using cmd As New MySqlCommand(sql, conn)

                    cmd.CommandTimeout = 30
                    cmd.ExecuteNonQuery()

                End Using

                AddLog("تم ضبط كلمة مرور root@localhost بنجاح.")

            End Using

            AddLog("تم إعداد حساب Root بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل إعداد حساب Root.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub
    Private Function TestMySqlRoot(
    port As Integer,
    rootPassword As String
) As Boolean

        Try

            AddLog("جاري اختبار اتصال Root...")

            Dim builder As New MySqlConnectionStringBuilder()

            builder.Server = "127.0.0.1"
            builder.Port = CUInt(port)
            builder.UserID = "root"
            builder.Password = rootPassword
            builder.CharacterSet = "utf8"
            builder.ConnectionTimeout = 10

            Using conn As New MySqlConnection(builder.ConnectionString)

                conn.Open()

                Using cmd As New MySqlCommand(
                "SELECT VERSION();",
                conn
            )

                    Dim version As String =
                    Convert.ToString(
                        cmd.ExecuteScalar()
                    )

                    AddLog("إصدار MySQL: " & version)

                    ' The prefix includes the trailing dot, so a value such as 5.7.44-log passes
                    ' but 5.70 would not.
                    If version.StartsWith("5.7.") Then

                        AddLog("اختبار Root نجح.")

                        Return True

                    End If

                End Using

            End Using

        Catch ex As Exception

            AddErrorLog("فشل اختبار Root.")
            AddErrorLog(ex.ToString())

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Validates the name, then as root runs CREATE USER IF NOT EXISTS followed by ALTER USER with
    ''' the same password, on one connection. The password is therefore set whether the account was
    ''' just created or already existed. A failure in either statement is logged and rethrown.
    ''' </summary>
    Private Sub CreateOrUpdateAdditionalUser(
    port As Integer,
    rootPassword As String,
    userName As String,
    userPassword As String
)

        Try

            If Not IsValidMySqlUserName(userName) Then
                Throw New Exception(
                "اسم المستخدم غير صالح: " & userName
            )
            End If

            AddLog(
            "جاري إنشاء المستخدم: " &
            userName &
            "@localhost"
        )

            Dim builder As New MySqlConnectionStringBuilder()

            builder.Server = "127.0.0.1"
            builder.Port = CUInt(port)
            builder.UserID = "root"
            builder.Password = rootPassword
            builder.CharacterSet = "utf8"
            builder.ConnectionTimeout = 10

            Using conn As New MySqlConnection(builder.ConnectionString)

                conn.Open()

                ' The validated name is concatenated directly; only the password is escaped.
                Dim sql As String =
                "CREATE USER IF NOT EXISTS '" &
                userName &
                "'@'localhost' IDENTIFIED BY '" &
                MySqlHelper.EscapeString(userPassword) &
                "';"

                Using cmd As New MySqlCommand(sql, conn)

                    cmd.CommandTimeout = 30
                    cmd.ExecuteNonQuery()

                End Using

                AddLog("تم إنشاء المستخدم إذا لم يكن موجوداً.")

                ' ALTER USER applies the password even when IF NOT EXISTS left an existing account
                ' untouched.
                sql =
                "ALTER USER '" &
                userName &
                "'@'localhost' IDENTIFIED BY '" &
                MySqlHelper.EscapeString(userPassword) &
                "';"

                Using cmd As New MySqlCommand(sql, conn)

                    cmd.CommandTimeout = 30
                    cmd.ExecuteNonQuery()

                End Using

                AddLog("تم ضبط كلمة مرور المستخدم.")

            End Using

            AddLog(
            "تم إنشاء/تحديث المستخدم بنجاح: " &
            userName &
            "@localhost"
        )

        Catch ex As Exception

            AddErrorLog("فشل إنشاء المستخدم الإضافي.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub

    Private Sub GrantAdditionalUserPrivileges(
    port As Integer,
    rootPassword As String,
    userName As String
)

        Try

            If Not IsValidMySqlUserName(userName) Then
                Throw New Exception(
                "اسم المستخدم غير صالح: " &
                userName
            )
            End If

            AddLog(
            "جاري منح صلاحيات المستخدم: " &
            userName
        )

            Dim builder As New MySqlConnectionStringBuilder()

            builder.Server = "127.0.0.1"
            builder.Port = CUInt(port)
            builder.UserID = "root"
            builder.Password = rootPassword
            builder.CharacterSet = "utf8"
            builder.ConnectionTimeout = 10

            Using conn As New MySqlConnection(builder.ConnectionString)

                conn.Open()

                ' The host part is fixed to localhost; accounts with the same name at other hosts
                ' are not affected.
                Dim sqlGrant As String =
                "GRANT ALL PRIVILEGES ON *.* TO '" &
                userName &
                "'@'localhost' WITH GRANT OPTION;"

                Using cmdGrant As New MySqlCommand(
                sqlGrant,
                conn
            )

                    cmdGrant.CommandTimeout = 30
                    cmdGrant.ExecuteNonQuery()

                End Using

                AddLog("تم منح ALL PRIVILEGES.")

                Using cmdFlush As New MySqlCommand(
                "FLUSH PRIVILEGES;",
                conn
            )

                    cmdFlush.CommandTimeout = 30
                    cmdFlush.ExecuteNonQuery()

                End Using

                AddLog("تم تنفيذ FLUSH PRIVILEGES.")

            End Using

            AddLog("تم منح صلاحيات المستخدم بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل منح صلاحيات المستخدم.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub
    Private Function TestAdditionalMySqlUser(
    port As Integer,
    userName As String,
    userPassword As String
) As Boolean

        Try

            AddLog(
            "جاري اختبار المستخدم الإضافي: " &
            userName
        )

            Dim builder As New MySqlConnectionStringBuilder()

            builder.Server = "127.0.0.1"
            builder.Port = CUInt(port)
            builder.UserID = userName
            builder.Password = userPassword
            builder.CharacterSet = "utf8"
            builder.ConnectionTimeout = 10

            Using conn As New MySqlConnection(builder.ConnectionString)

                conn.Open()

                Using cmd As New MySqlCommand(
                "SELECT USER(), CURRENT_USER(), VERSION();",
                conn
            )

                    Using reader = cmd.ExecuteReader()

                        ' At most one row is read.
                        If reader.Read() Then

                            AddLog("USER(): " & Convert.ToString(reader.GetValue(0)))
                            AddLog("CURRENT_USER(): " & Convert.ToString(reader.GetValue(1)))
                            AddLog("VERSION(): " & Convert.ToString(reader.GetValue(2)))

                        End If

                    End Using

                End Using

            End Using

            AddLog("اختبار المستخدم الإضافي نجح.")

            Return True

        Catch ex As Exception

            AddErrorLog("فشل اختبار المستخدم الإضافي.")
            AddErrorLog(ex.ToString())

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Runs two passes. First, every product under the Windows Installer Products key is checked
    ''' for a ProductName containing "ReportViewer 2010". Second, two fixed uninstall keys for one
    ''' product code are checked for the same text in DisplayName. Any exception shows a message box
    ''' and returns False, so the caller goes on to download and install.
    ''' </summary>
    Private Function IsReportViewerInstalled() As Boolean

        Try

            Using productsKey = Registry.LocalMachine.OpenSubKey(
            "SOFTWARE\Classes\Installer\Products"
        )

                If productsKey IsNot Nothing Then

                    For Each subKeyName In productsKey.GetSubKeyNames()

                        Using subKey = productsKey.OpenSubKey(subKeyName)

                            If subKey Is Nothing Then
                                Continue For
                            End If

                            Dim productName As String =
                        Convert.ToString(
                            subKey.GetValue(
                                "ProductName",
                                ""
                            )
                        )

                            ' Case-insensitive substring match, so names that add words before or
                            ' after still count.
                            If productName.IndexOf(
                            "ReportViewer 2010",
                            StringComparison.OrdinalIgnoreCase
                        ) >= 0 Then

                                Return True

                            End If

                        End Using

                    Next

                End If

            End Using

            ' One fixed product code, looked up under both the native and WOW6432Node uninstall
            ' paths; reached only when the Products scan found nothing.
            Dim productKeyPaths As String() =
        {
            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{C19B3EB6-B54C-3204-A4DF-88432E0C79F7}",
            "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{C19B3EB6-B54C-3204-A4DF-88432E0C79F7}"
        }

            For Each productKeyPath In productKeyPaths

                Using productKey = Registry.LocalMachine.OpenSubKey(
                productKeyPath
            )

                    If productKey IsNot Nothing Then

                        Dim displayName As String =
                    Convert.ToString(
                        productKey.GetValue(
                            "DisplayName",
                            ""
                        )
                    )

                        If displayName.IndexOf(
                        "ReportViewer 2010",
                        StringComparison.OrdinalIgnoreCase
                    ) >= 0 Then

                            Return True

                        End If

                    End If

                End Using

            Next

            Return False

        Catch ex As Exception

            MessageBox.Show(
            "خطأ أثناء التحقق من ReportViewer:" &
            Environment.NewLine &
            Environment.NewLine &
            ex.Message,
            "ReportViewer",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error
        )

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Checks that the file exists and is not empty, launches it with the runas verb, waits for it,
    ''' and treats a non-zero exit code as failure. Afterwards IsReportViewerInstalled must also
    ''' find the product, otherwise the method throws even when the installer returned 0. A declined
    ''' elevation prompt makes Process.Start throw, and that is logged and rethrown.
    ''' </summary>
    Private Sub InstallReportViewer(reportViewerFile As String)

        Try

            If String.IsNullOrEmpty(reportViewerFile) Then
                Throw New Exception("لم يتم تحديد مسار ملف ReportViewer.")
            End If

            If Not File.Exists(reportViewerFile) Then
                Throw New Exception(
                "ملف ReportViewer غير موجود:" &
                Environment.NewLine &
                reportViewerFile
            )
            End If

            Dim reportViewerFileInfo As New FileInfo(reportViewerFile)

            If reportViewerFileInfo.Length = 0 Then
                Throw New Exception(
                "ملف ReportViewer فارغ."
            )
            End If

            AddLog("ملف ReportViewer الجاهز للتثبيت:")
            AddLog(reportViewerFile)

            ' The label is set directly and DoEvents lets it paint before the blocking wait.
            lblStatus.Text = "جاري تثبيت ReportViewer..."
            Application.DoEvents()

            AddLog("جاري تشغيل مثبت ReportViewer...")

            Using proc As New Process()

                proc.StartInfo.FileName = reportViewerFile
                proc.StartInfo.UseShellExecute = True
                ' The runas verb needs UseShellExecute True, so the installer's output cannot be
                ' redirected and only its exit code is logged.
                proc.StartInfo.Verb = "runas"

                proc.Start()
                proc.WaitForExit()

                AddLog("انتهى مثبت ReportViewer.")
                AddLog("ExitCode: " & proc.ExitCode.ToString())

                If proc.ExitCode <> 0 Then
                    Throw New Exception(
                    "فشل تثبيت ReportViewer." &
                    Environment.NewLine &
                    "ExitCode: " &
                    proc.ExitCode.ToString()
                )
                End If

            End Using

            lblStatus.Text = "جاري التحقق من تثبيت ReportViewer..."
            Application.DoEvents()

            ' Exit code 0 alone is not enough; the product must also be detectable in the
            ' registry.
            If Not IsReportViewerInstalled() Then
                Throw New Exception(
                "انتهى برنامج تثبيت ReportViewer، لكن لم يتم العثور عليه في Windows."
            )
            End If

            AddLog("تم تثبيت ReportViewer بنجاح.")
            SetStatus("تم تثبيت ReportViewer بنجاح.")

        Catch ex As Exception

            AddErrorLog("فشل تثبيت ReportViewer.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as DownloadMySql57, for a single ReportViewer.exe. It fetches the expected hash
    ''' from &lt;url&gt;.sha256 and reuses a matching local copy. Otherwise it downloads to
    ''' .download, verifies the hash, deletes the old file and moves the new one into place. Unlike
    ''' DownloadMySql57 it does not create requirementsPath; the button handler creates that folder
    ''' first.
    ''' </summary>
    Private Function DownloadReportViewer(requirementsPath As String) As String

        Try

            Dim reportViewerUrl As String =
            ConfigurationManager.AppSettings("ReportViewerUrl")

            If String.IsNullOrEmpty(reportViewerUrl) Then
                Throw New Exception(
                "لم يتم تحديد رابط ReportViewer في App.config."
            )
            End If

            AddLog("جاري قراءة ملف ReportViewer من السيرفر لحساب SHA256...")

            Dim expectedSha As String =
            DownloadRemoteSHA256(reportViewerUrl)

            ' DownloadRemoteSHA256 throws on failure, so this is a second guard.
            If String.IsNullOrEmpty(expectedSha) Then
                Throw New Exception(
                "لم يتم تحديد ReportViewerSHA256 "
            )
            End If

            reportViewerUrl &= Get_TimeStamp_To_url()

            Dim reportViewerFileName As String =
            "ReportViewer.exe"

            Dim destinationFile As String =
            Path.Combine(
                requirementsPath,
                reportViewerFileName
            )

            AddLog("مسار ملف ReportViewer:")
            AddLog(destinationFile)

            If File.Exists(destinationFile) Then

                AddLog("تم العثور على ReportViewer محلياً.")
                AddLog("جاري التحقق من SHA256...")

                Dim existingSha As String =
                FileHelper.CalculateSHA256(destinationFile)

                AddLog("SHA256 المحلي:")
                AddLog(existingSha)

                AddLog("SHA256 المتوقع:")
                AddLog(expectedSha)

                If String.Equals(
                existingSha,
                expectedSha,
                StringComparison.OrdinalIgnoreCase
            ) Then

                    AddLog("ملف ReportViewer سليم ومطابق.")
                    AddLog("لن يتم تنزيل ReportViewer مرة أخرى.")

                    Return destinationFile

                End If

                AddLog("ملف ReportViewer موجود ولكن SHA256 غير مطابق.")
                AddLog("سيتم تنزيل نسخة جديدة.")

                Try
                    File.Delete(destinationFile)
                Catch ex As Exception
                    AddLog("تعذر حذف ملف ReportViewer القديم:")
                    AddLog(ex.Message)
                End Try

            Else

                AddLog("ملف ReportViewer غير موجود محلياً.")
                AddLog("سيتم تنزيله من السيرفر.")

            End If

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            AddLog("رابط ReportViewer:")
            AddLog(reportViewerUrl)

            AddLog("بدء تنزيل ReportViewer...")

            Dim tempFile As String = destinationFile & ".download"

            If File.Exists(tempFile) Then
                Try
                    File.Delete(tempFile)
                Catch
                End Try
            End If

            Using wc As New WebClient()

                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/5.0")

                wc.DownloadFile(
                reportViewerUrl,
                tempFile
            )

            End Using

            If Not File.Exists(tempFile) Then
                Throw New Exception(
                "فشل تنزيل ملف ReportViewer."
            )
            End If

            AddLog("اكتمل تنزيل ReportViewer.")
            AddLog("جاري التحقق من SHA256 للملف الذي تم تنزيله...")

            Dim downloadedSha As String =
            FileHelper.CalculateSHA256(tempFile)

            AddLog("SHA256 للملف الذي تم تنزيله:")
            AddLog(downloadedSha)

            AddLog("SHA256 للملف الموجود على السيرفر:")
            AddLog(expectedSha)

            If Not String.Equals(
            downloadedSha,
            expectedSha,
            StringComparison.OrdinalIgnoreCase
        ) Then

                Try
                    File.Delete(tempFile)
                Catch
                End Try

                Throw New Exception(
                "ملف ReportViewer الذي تم تنزيله لا يطابق الملف الموجود على السيرفر."
            )

            End If

            If File.Exists(destinationFile) Then
                File.Delete(destinationFile)
            End If

            File.Move(
            tempFile,
            destinationFile
        )

            AddLog("تم حفظ ReportViewer في:")
            AddLog(destinationFile)

            Return destinationFile

        Catch ex As Exception

            AddErrorLog("فشل تجهيز ملف ReportViewer.")
            AddErrorLog(ex.ToString())

            Throw

        End Try

    End Function


    ''' <summary>
    ''' Sets the process-wide protocol to TLS 1.2 at form load, falling back to TLS 1.0 if the
    ''' framework rejects that value; the download methods set TLS 1.2 again before each request
    ''' without a fallback.
    ''' </summary>
    Private Sub EnableTls()
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Catch
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
        End Try
    End Sub

    ''' <summary>
    ''' Installs one manifest entry under installPath. The relative path is mapped, and a path
    ''' resolving outside installPath is refused. If the existing file's SHA-256 already equals
    ''' item.SHA256, the download is skipped. Otherwise the file goes to a .download temp file, is
    ''' hash-checked and replaces the target. Failures are rethrown wrapped with the item path; the
    ''' button handler records them and continues with the next entry.
    ''' </summary>
    Private Sub DownloadFile(item As ManifestFile, installPath As String)

        Try

            ' Manifest paths use '/'; for example bin/app.exe becomes bin\app.exe under
            ' installPath.
            Dim relativePath As String = item.Path.Replace("/"c, Path.DirectorySeparatorChar)
            Dim destinationFile As String = Path.Combine(installPath, relativePath)

            ' Rejects entries such as ../x or absolute paths, so a manifest entry cannot write
            ' outside the install folder.
            If Not IsPathInsideFolder(destinationFile, installPath) Then
                Throw New Exception("مسار الملف خارج مجلد التثبيت: " & item.Path)
            End If

            Dim destinationFolder As String = Path.GetDirectoryName(destinationFile)

            If Not Directory.Exists(destinationFolder) Then
                Directory.CreateDirectory(destinationFolder)
                AddLog("تم إنشاء المجلد: " & destinationFolder)
            End If

            If File.Exists(destinationFile) Then

                AddLog("الملف موجود، جاري فحص SHA256: " & item.Path)

                Dim existingSha As String = FileHelper.CalculateSHA256(destinationFile)

                ' A matching file costs only a local hash, so running the installer again
                ' downloads just missing or changed files.
                If String.Equals(existingSha, item.SHA256, StringComparison.OrdinalIgnoreCase) Then
                    AddLog("الملف مطابق، تم تخطي التنزيل: " & item.Path)
                    Exit Sub
                End If

                AddLog("الملف موجود ولكن SHA256 مختلف، سيتم تنزيله: " & item.Path)

            Else
                AddLog("الملف غير موجود، سيتم تنزيله: " & item.Path)
            End If

            Dim baseUrl As String = ConfigurationManager.AppSettings("BaseUrl")
            Dim filesFolder As String = ConfigurationManager.AppSettings("FilesFolder")
            Dim fileUrl As String

            ' .php files go through a separate endpoint with the path as a query value; api/a
            ' b.php becomes file=api%2Fa%20b.php, because EscapeDataString also encodes the slash,
            ' followed by &t= and the timestamp suffix.
            If item.Path.EndsWith(".php", StringComparison.OrdinalIgnoreCase) Then

                Dim downloadEndpoint As String =
                ConfigurationManager.AppSettings("DownloadEndpoint")

                If String.IsNullOrWhiteSpace(downloadEndpoint) Then
                    Throw New Exception("لم يتم تعريف DownloadEndpoint في App.config")
                End If

                Dim encodedPath As String =
                Uri.EscapeDataString(item.Path.Replace("\"c, "/"c))

                fileUrl =
                downloadEndpoint.TrimEnd("/"c) &
                "?file=" &
                encodedPath &
                "&t=" &
                Get_TimeStamp_To_url()

            Else

                ' Other files use BaseUrl, FilesFolder and the encoded path joined by single
                ' slashes; BaseUrl with a trailing slash, FilesFolder /files/ and path img/a b.png
                ' give <BaseUrl>/files/img/a%20b.png?<timestamp>.
                Dim urlRelativePath As String =
                BuildUrlPath(item.Path)

                fileUrl =
                baseUrl.TrimEnd("/"c) &
                "/" &
                filesFolder.Trim("/"c) &
                "/" &
                urlRelativePath &
                Get_TimeStamp_To_url()

            End If

            AddLog("رابط التنزيل: " & fileUrl)

            Dim tempFile As String = destinationFile & ".download"

            AddLog("المسار المحلي: " & destinationFile)
            AddLog("الملف المؤقت: " & tempFile)

            If File.Exists(tempFile) Then
                Try
                    File.Delete(tempFile)
                Catch ex As Exception
                    AddLog("تعذر حذف الملف المؤقت: " & ex.Message)
                End Try
            End If

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            AddLog("بدء تنزيل: " & item.Path)

            Using wc As New WebClient()
                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/5.0")
                wc.Headers.Add(HttpRequestHeader.Accept, "*/*")
                wc.DownloadFile(fileUrl, tempFile)
            End Using

            AddLog("اكتمل تنزيل: " & item.Path)

            If Not File.Exists(tempFile) Then
                Throw New Exception("فشل تنزيل الملف: " & item.Path)
            End If

            Dim downloadedSha As String = FileHelper.CalculateSHA256(tempFile)
            AddLog("SHA256 للملف الذي تم تنزيله: " & downloadedSha)
            AddLog("SHA256 المتوقع: " & item.SHA256)

            ' On a mismatch the temp file is deleted and the existing destination, if any, is left
            ' unchanged.
            If Not String.Equals(downloadedSha, item.SHA256, StringComparison.OrdinalIgnoreCase) Then
                Try
                    File.Delete(tempFile)
                Catch
                End Try

                Throw New Exception(
                "فشل التحقق من الملف بعد التنزيل." & Environment.NewLine &
                "الملف: " & item.Path
            )
            End If

            ' Between Delete and Move there is a moment with no destination file; if Move fails,
            ' the verified data remains in the .download file.
            If File.Exists(destinationFile) Then
                File.Delete(destinationFile)
            End If

            File.Move(tempFile, destinationFile)

            AddLog("تم تثبيت الملف بنجاح: " & item.Path)

        Catch ex As Exception

            AddErrorLog("حدث خطأ في الملف: " & item.Path)
            AddErrorLog(ex.ToString())

            ' The inner exception is kept so the whole chain appears in the handler's
            ' ex.ToString() log.
            Throw New Exception(
            "حدث خطأ أثناء تنزيل الملف:" & Environment.NewLine &
            item.Path & Environment.NewLine & Environment.NewLine &
            ex.Message,
            ex
        )

        End Try

    End Sub

    ''' <summary>
    ''' Normalizes both paths with GetFullPath and trims trailing separators. Returns True when they
    ''' are equal or when the candidate starts with the base plus a separator, ignoring case.
    ''' Example: with base C:\app, C:\app\bin\x is inside. C:\app2\x is not, because the prefix
    ''' compared is C:\app\. C:\app\..\x normalizes to C:\x and is also not inside.
    ''' </summary>
    Private Function IsPathInsideFolder(candidatePath As String, baseFolder As String) As Boolean

        Dim separators As Char() = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
        Dim fullBase As String = Path.GetFullPath(baseFolder).TrimEnd(separators)
        Dim fullCandidate As String = Path.GetFullPath(candidatePath).TrimEnd(separators)

        If String.Equals(fullCandidate, fullBase, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return fullCandidate.StartsWith(fullBase & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Percent-encodes each path segment byte by byte over its UTF-8 form, keeping only A-Z, a-z,
    ''' 0-9, '-', '_', '.' and '~'. Non-empty segments are joined with '/'; empty segments from
    ''' leading or doubled slashes are dropped. Example: docs\My File.pdf becomes
    ''' docs/My%20File.pdf, and é becomes %C3%A9 with uppercase hex.
    ''' </summary>
    Private Function BuildUrlPath(relativePath As String) As String

        If String.IsNullOrEmpty(relativePath) Then
            Return ""
        End If

        relativePath = relativePath.Replace("\"c, "/"c)

        Dim parts() As String = relativePath.Split("/"c)
        Dim result As New Text.StringBuilder()

        For Each part In parts

            If String.IsNullOrEmpty(part) Then
                Continue For
            End If

            If result.Length > 0 Then
                result.Append("/")
            End If

            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(part)

            For Each b As Byte In bytes

                If (b >= Asc("A"c) AndAlso b <= Asc("Z"c)) OrElse
                   (b >= Asc("a"c) AndAlso b <= Asc("z"c)) OrElse
                   (b >= Asc("0"c) AndAlso b <= Asc("9"c)) OrElse
                   b = Asc("-"c) OrElse
                   b = Asc("_"c) OrElse
                   b = Asc("."c) OrElse
                   b = Asc("~"c) Then

                    ' The kept bytes are ASCII, so ChrW of the byte yields the same character.
                    result.Append(ChrW(b))

                Else

                    result.Append("%"c)
                    result.Append(b.ToString("X2"))

                End If

            Next

        Next

        Return result.ToString()

    End Function

    ''' <summary>
    ''' Downloads &lt;BaseUrl&gt;/&lt;ManifestFile&gt;?&lt;timestamp&gt; and deserializes it as JSON
    ''' into Manifest with DataContractJsonSerializer. An empty response throws. Logging reads
    ''' Files.Count, so a manifest with no files list fails inside this method, where it is logged
    ''' and rethrown.
    ''' </summary>
    Private Function DownloadManifest() As Manifest
        Try

            Dim baseUrl As String = ConfigurationManager.AppSettings("BaseUrl")
            ' The suffix is appended to the ManifestFile name before joining, so manifest.json
            ' becomes <BaseUrl>/manifest.json?yyyy-MM-dd-HH-mm-ss.
            Dim manifestFile As String = ConfigurationManager.AppSettings("ManifestFile") & Get_TimeStamp_To_url()
            Dim manifestUrl As String = baseUrl.TrimEnd("/"c) & "/" & manifestFile

            AddLog("جاري تحميل Manifest:")
            AddLog(manifestUrl)

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using wc As New WebClient()
                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/5.0")

                Dim data As Byte() = wc.DownloadData(manifestUrl)

                If data Is Nothing OrElse data.Length = 0 Then
                    Throw New Exception("ملف Manifest فارغ.")
                End If

                Using ms As New MemoryStream(data)

                    Dim serializer As New DataContractJsonSerializer(GetType(Manifest))
                    Dim loadedManifest As Manifest = CType(serializer.ReadObject(ms), Manifest)

                    AddLog("تم تحميل Manifest بنجاح.")
                    AddLog("إصدار البرنامج: " & loadedManifest.Version)
                    AddLog("عدد الملفات: " & loadedManifest.Files.Count.ToString())

                    Return loadedManifest

                End Using

            End Using

        Catch ex As Exception

            AddErrorLog("فشل تحميل Manifest.")
            AddErrorLog(ex.ToString())

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds &lt;BaseUrl&gt;/&lt;FilesFolder&gt;/&lt;segments&gt;, escaping each non-empty segment
    ''' with Uri.EscapeDataString; unlike the URL built in DownloadFile, no timestamp suffix is
    ''' added.
    ''' </summary>
    Private Function BuildFileUrl(relativePath As String) As String

        Dim baseUrl As String =
        ConfigurationManager.AppSettings("BaseUrl")

        Dim filesFolder As String =
        ConfigurationManager.AppSettings("FilesFolder")

        Dim urlPath As String =
        relativePath.Replace("\"c, "/"c)

        Dim parts() As String =
        urlPath.Split("/"c)

        Dim encodedParts As New List(Of String)

        For Each part In parts

            If part <> "" Then

                encodedParts.Add(
                Uri.EscapeDataString(part)
            )

            End If

        Next

        Return baseUrl.TrimEnd("/"c) &
               "/" &
               filesFolder.Trim("/"c) &
               "/" &
               String.Join(
               "/",
               encodedParts.ToArray()
           )

    End Function

    ''' <summary>
    ''' Recursively copies files and then subfolders, overwriting same-named files. It matches
    ''' CopyFolder except that a missing source surfaces as the DirectoryNotFoundException from
    ''' Directory.GetFiles rather than a custom message.
    ''' </summary>
    Private Sub CopyDirectoryContents(
    sourceDirectory As String,
    destinationDirectory As String
)

        If Not Directory.Exists(destinationDirectory) Then
            Directory.CreateDirectory(destinationDirectory)
        End If

        For Each filePath In Directory.GetFiles(sourceDirectory)

            Dim fileName As String =
                IO.Path.GetFileName(filePath)

            Dim destinationFilePath As String = IO.Path.Combine(destinationDirectory, fileName)

            File.Copy(filePath, destinationFilePath, True)

        Next

        For Each folderPath In Directory.GetDirectories(sourceDirectory)

            Dim folderName As String =
                IO.Path.GetFileName(folderPath)

            Dim destinationFolderPath As String = IO.Path.Combine(destinationDirectory, folderName)

            CopyDirectoryContents(
            folderPath,
            destinationFolderPath
        )

        Next

    End Sub


    ''' <summary>
    ''' Copies the font file into the Windows Fonts folder when no file of that name is there yet.
    ''' It then registers the font under HKLM Windows NT Fonts, using the file name without
    ''' extension as the value name and the file name as the data. Errors show a warning box and
    ''' return False, so InstallFonts does not count the font and moves on.
    ''' </summary>
    Private Function InstallSingleFont(fontPath As String) As Boolean

        Try

            Dim fontsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim fileName As String = Path.GetFileName(fontPath)
            Dim destinationFont As String = IO.Path.Combine(fontsFolder, fileName)

            If Not File.Exists(destinationFont) Then
                ' An existing file of the same name is kept even if its content differs.
                File.Copy(fontPath, destinationFont, True)
            End If

            Dim registryPath As String =
            "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts"

            Using regKey As RegistryKey =
            Registry.LocalMachine.OpenSubKey(
                registryPath,
                True
            )

                ' If the key is missing, the file stays copied and the method still returns True.
                If regKey IsNot Nothing Then

                    ' Example: MyFont-Bold.ttf registers value MyFont-Bold with data
                    ' MyFont-Bold.ttf.
                    Dim fontName As String =
                    Path.GetFileNameWithoutExtension(
                        fileName
                    )

                    regKey.SetValue(
                    fontName,
                    fileName
                )

                End If

            End Using

            Return True

        Catch ex As Exception
            MessageBox.Show(
            "تعذر تثبيت الخط:" & Environment.NewLine &
                fontPath & Environment.NewLine & Environment.NewLine &
                ex.Message,
            "تثبيت الخطوط",
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning
        )
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Installs fonts from the top level of &lt;installPath&gt;\Fonts, taking only .ttf, .otf and
    ''' .fon files; other files are skipped silently. Progress and the final count are reported only
    ''' through lblStatus, not the log. A missing folder or an empty folder returns early with a
    ''' status message.
    ''' </summary>
    Private Sub InstallFonts(installPath As String)

        Dim fontsPath As String =
        IO.Path.Combine(
            installPath,
            "Fonts"
        )

        If Not Directory.Exists(fontsPath) Then

            lblStatus.Text = "مجلد الخطوط غير موجود"
            Application.DoEvents()

            Return

        End If

        Dim fontFiles As String() =
        Directory.GetFiles(
            fontsPath,
            "*.*",
            SearchOption.TopDirectoryOnly
             )

        If fontFiles.Length = 0 Then

            lblStatus.Text = "لا توجد خطوط للتثبيت"
            Application.DoEvents()

            Return

        End If

        Dim installedCount As Integer = 0

        For Each fontFile In fontFiles

            Dim ext As String =
            Path.GetExtension(
                fontFile
            ).ToLowerInvariant()

            ' The extension is lower-cased first, so A.TTF is accepted while a.woff is skipped.
            If ext <> ".ttf" AndAlso
           ext <> ".otf" AndAlso
           ext <> ".fon" Then

                Continue For

            End If

            lblStatus.Text =
            "جاري تثبيت الخط: " &
            Path.GetFileName(fontFile)

            Application.DoEvents()

            If InstallSingleFont(fontFile) Then
                installedCount += 1
            End If

        Next

        lblStatus.Text = "تم تثبيت " & installedCount.ToString() & " خط"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Applies TLS settings and fills in default paths, service name and port, which the user can
    ''' change before pressing Install.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        EnableTls()
        Me.txtInstallPath.Text = "D:\bribetec\"
        Me.txt_mysql_setup_path.Text = "C:\Program Files\MySQL\MySQL Server 5.7"
        Me.txt_mysql_data_path.Text = "C:\ProgramData\MySQL\MySQL Server 5.7"
        Me.txtMySqlServiceName.Text = "MySQL57"
        Me.txtPort.Text = "3306"
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        BrowseForFolder(txtInstallPath, "اختر مجلد تثبيت البرنامج")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        BrowseForFolder(txt_mysql_setup_path, "اختر مجلد تثبيت MySQL")
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        BrowseForFolder(txt_mysql_data_path, "اختر مجلد بيانات MySQL")
    End Sub

    ''' <summary>
    ''' The dialog starts at the current text only when that folder exists, and the text box changes
    ''' only on OK, so cancelling leaves it as it was.
    ''' </summary>
    Private Sub BrowseForFolder(target As TextBox, description As String)
        Using fbd As New FolderBrowserDialog()

            fbd.Description = description

            If Directory.Exists(target.Text) Then
                fbd.SelectedPath = target.Text
            End If

            If fbd.ShowDialog() = DialogResult.OK Then
                target.Text = fbd.SelectedPath
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Runs the whole installation on the UI thread. Folders are created first and the manifest is
    ''' downloaded. Individual manifest file failures are collected in failedFiles and do not stop
    ''' the run. Any later step that throws, such as the folder copy, ReportViewer or MySQL, jumps
    ''' to the catch, which resets progress and shows the error. The regional changes run only after
    ''' the MySQL part has succeeded or been skipped, and Finally always unlocks the inputs.
    ''' </summary>
    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click

        ' Declared outside Try so the code after the loop can report which files failed.
        Dim failedFiles As New List(Of String)

        Try

            rtbLog.Clear()

            AddLog("========================================")
            AddLog("بدء تثبيت البرنامج")
            AddLog("========================================")

            Dim installPath As String = txtInstallPath.Text.Trim()

            ' Returns before anything is locked; Finally still runs and simply re-enables inputs
            ' that were never disabled.
            If String.IsNullOrEmpty(installPath) Then
                AddErrorLog("لم يتم تحديد مسار تثبيت البرنامج.")
                MessageBox.Show(
                    "يرجى تحديد مسار تثبيت البرنامج.",
                    "التثبيت",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                )

                Exit Sub
            End If

            AddLog("مسار تثبيت البرنامج:")
            AddLog(installPath)

            If Not Directory.Exists(installPath) Then
                Directory.CreateDirectory(installPath)
                AddLog("تم إنشاء مجلد التثبيت.")
            Else
                AddLog("مجلد التثبيت موجود مسبقاً.")
            End If

            Dim appFilesPath As String = Path.Combine(installPath, "app_Files")
            If Not Directory.Exists(appFilesPath) Then
                Directory.CreateDirectory(appFilesPath)
                AddLog("تم إنشاء مجلد app_Files:")
                AddLog(appFilesPath)
            Else
                AddLog("مجلد app_Files موجود مسبقاً.")
            End If

            Dim requirementsPath As String = IO.Path.Combine(installPath, "Requirements")
            If Not Directory.Exists(requirementsPath) Then
                Directory.CreateDirectory(requirementsPath)
                AddLog("تم إنشاء مجلد Requirements:")
                AddLog(requirementsPath)
            Else
                AddLog("مجلد Requirements موجود مسبقاً.")
            End If

            Dim bkbPath As String = IO.Path.Combine(installPath, "bkb")
            If Not Directory.Exists(bkbPath) Then
                Directory.CreateDirectory(bkbPath)
                AddLog("تم إنشاء مجلد bkb:")
                AddLog(bkbPath)
            Else
                AddLog("مجلد bkb موجود مسبقاً.")
            End If

            btnInstall.Enabled = False
            btnBrowse.Enabled = False
            txt_mysql_data_path.ReadOnly = True
            txt_mysql_setup_path.ReadOnly = True
            Me.txtInstallPath.ReadOnly = True
            Me.txtMySqlServiceName.ReadOnly = True
            Me.txtPort.ReadOnly = True

            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = 100
            ProgressBar1.Value = 0

            SetStatus("جاري بدء التثبيت...")


            SetStatus("جاري تحميل Manifest...")
            Dim appManifest As Manifest = DownloadManifest()

            ' DownloadManifest throws rather than returning Nothing, so this is a second guard.
            If appManifest Is Nothing Then
                Throw New Exception("تعذر تحميل Manifest.")
            End If

            If appManifest.Files Is Nothing OrElse appManifest.Files.Count = 0 Then
                Throw New Exception("لا توجد ملفات في Manifest.")
            End If

            AddLog("إصدار البرنامج: " & appManifest.Version)
            AddLog("عدد الملفات: " & appManifest.Files.Count.ToString())

            Dim total As Integer
            Dim counter As Integer


            SetStatus("جاري تنزيل ملفات البرنامج...")

            AddLog("سيتم حفظ ملفات البرنامج داخل:")
            AddLog(appFilesPath)

            total = appManifest.Files.Count
            counter = 0

            For Each item As ManifestFile In appManifest.Files

                counter += 1

                SetStatus(
                "جاري تنزيل الملف " &
                counter.ToString() &
                " من " &
                total.ToString()
            )

                AddLog(
                "الملف: " &
                item.Path
            )

                ' Per-file try: a failure is recorded and the loop moves on, so one bad file does
                ' not abort the install.
                Try

                    DownloadFile(
                    item,
                    appFilesPath
                )

                Catch ex As Exception

                    failedFiles.Add(item.Path)

                    AddErrorLog("========================================")
                    AddErrorLog("فشل تحميل الملف:")
                    AddErrorLog(item.Path)
                    AddErrorLog("الخطأ:")
                    AddErrorLog(ex.ToString())
                    AddErrorLog("سيتم تجاوز الملف والانتقال إلى الملف التالي.")
                    AddErrorLog("========================================")

                End Try

                ' "/" is floating division, then CInt rounds to the nearest integer; with total 3,
                ' counters 1, 2 and 3 give 33, 67 and 100. The clamps keep the value inside the
                ' bar's 0 to 100 range.
                Dim progress As Integer =
                CInt((counter * 100) / total)

                If progress < 0 Then progress = 0
                If progress > 100 Then progress = 100

                ProgressBar1.Value = progress
                Application.DoEvents()

            Next

            AddLog("تم الانتهاء من محاولة تنزيل جميع ملفات البرنامج.")

            If failedFiles.Count = 0 Then
                AddLog("تم تحميل جميع ملفات البرنامج بنجاح.")
            Else
                AddErrorLog("========================================")
                AddErrorLog("تحذير: توجد ملفات حدث خطأ أثناء تحميلها.")
                AddErrorLog("عدد الملفات التي فشل تحميلها: " & failedFiles.Count.ToString())
                AddErrorLog("الملفات الفاشلة:")

                For Each failedFile In failedFiles
                    AddErrorLog(" - " & failedFile)
                Next

                AddErrorLog("========================================")
            End If

            ' The copy runs even when some manifest files failed; a missing source folder throws
            ' and aborts the whole install.
            Dim copySource As String = Path.Combine(appFilesPath, "fatoora-zatca-for-dotnet-php")
            Dim copyDestination As String = Path.Combine("C:\", "fatoora-zatca-for-dotnet-php")

            AddLog("جاري نسخ المجلد إلى C:\...")
            AddLog("من: " & copySource)
            AddLog("إلى: " & copyDestination)

            CopyFolder(copySource, copyDestination)

            AddLog("تم نسخ المجلد بنجاح.")

            ' Written after the download loop whatever its individual results, so version.txt can
            ' show the manifest version while some files are missing.
            Dim versionPath As String = Path.Combine(installPath, "version.txt")
            File.WriteAllText(versionPath, appManifest.Version)

            AddLog("تم إنشاء version.txt.")

            SetStatus("جاري تثبيت الخطوط...")
            ' Fonts are looked for under app_Files\Fonts, not under the install root.
            InstallFonts(appFilesPath)
            AddLog("تم الانتهاء من تثبيت الخطوط.")

            SetStatus("جاري التحقق من ReportViewer...")
            If IsReportViewerInstalled() Then
                AddLog("ReportViewer مثبت مسبقاً.")
                SetStatus("ReportViewer مثبت مسبقاً.")
            Else
                AddLog("ReportViewer غير مثبت.")
                SetStatus("جاري تجهيز ReportViewer...")
                Dim reportViewerFilePath As String = DownloadReportViewer(requirementsPath)

                If String.IsNullOrEmpty(reportViewerFilePath) Then
                    Throw New Exception("فشل تجهيز ملف ReportViewer.")
                End If

                If Not File.Exists(reportViewerFilePath) Then
                    Throw New Exception(
                    "ملف ReportViewer غير موجود:" &
                    Environment.NewLine &
                    reportViewerFilePath
                )
                End If

                AddLog("ملف ReportViewer:")
                AddLog(reportViewerFilePath)

                SetStatus("جاري تثبيت ReportViewer...")
                InstallReportViewer(reportViewerFilePath)
                AddLog("تم تثبيت ReportViewer بنجاح.")
            End If

            SetStatus("جاري التحقق من وجود MySQL Server...")

            AddLog("جاري البحث عن أي MySQL Server مثبت.")

            ' A detection error inside this check returns True, so an uncertain result takes the
            ' skip branch.
            If IsAnyMySqlServerInstalled() Then

                AddLog("تم العثور على MySQL Server مثبت مسبقاً.")
                AddLog("سيتم تخطي جميع إجراءات MySQL.")
                AddLog("لن يتم تنزيل MySQL.")
                AddLog("لن يتم تغيير MySQL.")
                AddLog("لن يتم إنشاء Service.")
                AddLog("لن يتم تغيير Port أو Root.")

                SetStatus("يوجد MySQL Server مثبت مسبقاً - تم تخطي MySQL.")

            Else

                AddLog("لم يتم العثور على أي MySQL Server.")
                AddLog("سيتم تثبيت MySQL Server 5.7.44.")

                SetStatus("جاري تثبيت MySQL Server 5.7.44...")

                Dim mysqlInstallPath As String =
                Me.txt_mysql_setup_path.Text.Trim()

                Dim mysqlDataPath As String =
                Me.txt_mysql_data_path.Text.Trim()

                Dim mysqlServiceName As String =
                Me.txtMySqlServiceName.Text.Trim()

                If String.IsNullOrEmpty(mysqlInstallPath) Then
                    Throw New Exception("لم يتم تحديد MySqlInstallPath.")
                End If

                If String.IsNullOrEmpty(mysqlDataPath) Then
                    Throw New Exception("لم يتم تحديد MySqlDataPath.")
                End If

                If String.IsNullOrEmpty(mysqlServiceName) Then
                    Throw New Exception("لم يتم تحديد MySqlServiceName.")
                End If

                AddLog("MySQL Install Path: " & mysqlInstallPath)
                AddLog("MySQL Data Path: " & mysqlDataPath)
                AddLog("MySQL Service Name: " & mysqlServiceName)

                Dim mysqlPortText As String =
                Me.txtPort.Text.Trim()

                ' Blank port text keeps 3306, non-numeric text throws, and numbers outside 1 to
                ' 65535 are rejected just below.
                Dim mysqlPort As Integer = 3306

                If Not String.IsNullOrEmpty(mysqlPortText) Then
                    If Not Integer.TryParse(
                    mysqlPortText,
                    mysqlPort
                ) Then
                        Throw New Exception(
                        "قيمة MySqlPort غير صحيحة."
                    )
                    End If
                End If

                If mysqlPort < 1 OrElse mysqlPort > 65535 Then
                    Throw New Exception(
                    "منفذ MySQL غير صحيح: " &
                    mysqlPort.ToString()
                )
                End If

                AddLog(
                "MySQL Port: " &
                mysqlPort.ToString()
            )

                ' Credentials come from App.config; all three must be non-empty and the user name
                ' must pass IsValidMySqlUserName before any MySQL file is downloaded.
                Dim mysqlRootPassword As String =
                ConfigurationManager.AppSettings(
                    "MySqlRootPassword"
                )

                Dim mysqlAdditionalUser As String =
                ConfigurationManager.AppSettings(
                    "MySqlAdditionalUser"
                )

                Dim mysqlAdditionalPassword As String =
                ConfigurationManager.AppSettings(
                    "MySqlAdditionalPassword"
                )

                If String.IsNullOrEmpty(
                mysqlRootPassword
            ) Then
                    Throw New Exception(
                    "لم يتم تحديد MySqlRootPassword في App.config."
                )
                End If

                If String.IsNullOrEmpty(
                mysqlAdditionalUser
            ) Then
                    Throw New Exception(
                    "لم يتم تحديد MySqlAdditionalUser في App.config."
                )
                End If

                If String.IsNullOrEmpty(
                mysqlAdditionalPassword
            ) Then
                    Throw New Exception(
                    "لم يتم تحديد MySqlAdditionalPassword في App.config."
                )
                End If

                If Not IsValidMySqlUserName(
                mysqlAdditionalUser
            ) Then
                    Throw New Exception(
                    "اسم مستخدم MySQL غير صالح: " &
                    mysqlAdditionalUser
                )
                End If

                AddLog(
                "MySQL Additional User: " &
                mysqlAdditionalUser &
                "@127.0.0.1"
            )

                SetStatus("جاري تجهيز MySQL Server 5.7.44...")

                AddLog("سيتم حفظ ملف MySQL داخل:")
                AddLog(requirementsPath)

                Dim mysqlArchive As String =
                DownloadMySql57(
                    requirementsPath
                )

                If String.IsNullOrEmpty(
                mysqlArchive
            ) Then
                    Throw New Exception(
                    "فشل تجهيز ملف MySQL."
                )
                End If

                If Not File.Exists(
                mysqlArchive
            ) Then
                    Throw New Exception(
                    "ملف MySQL غير موجود:" &
                    Environment.NewLine &
                    mysqlArchive
                )
                End If

                AddLog(
                    "ملف MySQL الجاهز:"
                )

                AddLog(
                    mysqlArchive
                )

                SetStatus(
                    "جاري فك ضغط MySQL Server 5.7.44..."
                )

                ExtractMySql57(
                    mysqlArchive,
                    mysqlInstallPath
                )

                If Not Directory.Exists(
                    mysqlDataPath
                ) Then

                    Directory.CreateDirectory(
                        mysqlDataPath
                    )

                    AddLog(
                        "تم إنشاء Data Directory."
                    )

                Else

                    AddLog(
                        "Data Directory موجود."
                    )

                End If

                ' Recursive file count: any existing file aborts the install rather than
                ' initializing over existing data, while empty subfolders alone pass.
                Dim existingDataFiles =
                Directory.GetFiles(
                    mysqlDataPath,
                    "*",
                    SearchOption.AllDirectories
                )

                If existingDataFiles.Length > 0 Then

                    AddErrorLog(
                        "Data Directory ليس فارغاً."
                    )

                    AddErrorLog(
                        "المسار:"
                    )

                    AddErrorLog(
                        mysqlDataPath
                    )

                    AddErrorLog(
                        "عدد الملفات الموجودة: " &
                        existingDataFiles.Length.ToString()
                    )

                    Throw New Exception(
                        "مجلد MySQL Data Directory ليس فارغاً." &
                        Environment.NewLine &
                        Environment.NewLine &
                        mysqlDataPath &
                        Environment.NewLine &
                        Environment.NewLine &
                        "يجب أن يكون المجلد فارغاً قبل تهيئة MySQL." &
                        Environment.NewLine &
                        "لم يتم حذف أي ملفات تلقائياً حفاظاً على البيانات."
                    )

                End If

                AddLog(
                    "Data Directory فارغ وجاهز للتهيئة."
                )

                SetStatus(
                    "جاري ضبط صلاحيات MySQL..."
                )

                ' Order matters: set permissions on the empty folder, initialize, write my.ini
                ' into the data folder, register the service with that my.ini, start it, then set
                ' root's password while it is still blank from --initialize-insecure.
                SetMySqlDataPermissions(
                    mysqlDataPath
                )

                AddLog(
                    "تم ضبط صلاحيات MySQL بنجاح."
                )


                SetStatus(
                "جاري تهيئة MySQL Server 5.7.44..."
            )

                InitializeMySql(
                mysqlInstallPath,
                mysqlDataPath
            )

                AddLog(
                "تمت تهيئة MySQL Data Directory بنجاح."
            )
                SetStatus(
                    "جاري إنشاء إعدادات MySQL..."
                )

                CreateMySqlIni(
                    mysqlInstallPath,
                    mysqlDataPath,
                    mysqlPort
                )

                SetStatus(
                    "جاري إنشاء خدمة MySQL..."
                )

                CreateMySqlService(
                    mysqlInstallPath,
                    mysqlServiceName
                )

                SetStatus(
                    "جاري تشغيل خدمة MySQL..."
                )

                StartMySqlService(
                    mysqlServiceName
                )

                AddLog(
                    "انتظار استقرار MySQL..."
                )

                ' Fixed 3-second pause between the service reporting Running and the first
                ' connection.
                Threading.Thread.Sleep(
                    3000
                )

                SetStatus(
                    "جاري إعداد حساب Root..."
                )

                ConfigureRootUser(
                    mysqlPort,
                    mysqlRootPassword
                )

                SetStatus(
                    "جاري اختبار اتصال Root..."
                )

                Dim rootTestSucceeded As Boolean =
                TestMySqlRoot(
                    mysqlPort,
                    mysqlRootPassword
                )

                ' TestMySqlRoot never throws, so its False result is turned into an exception here
                ' to reach the catch.
                If Not rootTestSucceeded Then
                    Throw New Exception(
                    "تم تشغيل MySQL ولكن فشل الاتصال بحساب Root."
                )
                End If

                SetStatus(
                    "جاري إنشاء المستخدم الإضافي..."
                )

                CreateOrUpdateAdditionalUser(
                    mysqlPort,
                    mysqlRootPassword,
                    mysqlAdditionalUser,
                    mysqlAdditionalPassword
                )

                SetStatus(
                    "جاري منح صلاحيات المستخدم الإضافي..."
                )

                GrantAdditionalUserPrivileges(
                    mysqlPort,
                    mysqlRootPassword,
                    mysqlAdditionalUser
                )

                SetStatus(
                    "جاري اختبار المستخدم الإضافي..."
                )

                Dim additionalUserTestSucceeded As Boolean =
                TestAdditionalMySqlUser(
                    mysqlPort,
                    mysqlAdditionalUser,
                    mysqlAdditionalPassword
                )

                If Not additionalUserTestSucceeded Then
                    Throw New Exception(
                    "تم إنشاء المستخدم الإضافي ولكن فشل اختبار الاتصال به."
                )
                End If
                ' The archive stays in Requirements, so a later run with a matching hash skips the
                ' download.
                AddLog(
                    "تم الاحتفاظ بملف MySQL داخل Requirements."
                )

                AddLog(
                    mysqlArchive
                )

                SetStatus(
                    "تم تثبيت MySQL Server 5.7.44 وإعداده بنجاح."
                )

            End If

            ProgressBar1.Value = 100

            AddLog("========================================")
            AddLog("اكتمل التثبيت بنجاح.")
            AddLog("لم يتم إنشاء أي Database أو Schema.")
            AddLog("========================================")

            SetStatus("جاري ضبط تنسيق Windows...")

            ' Regional changes come last and report problems only through the log. The two format
            ' methods catch their own exceptions, and the system locale method returns False
            ' instead of throwing, so none of them can fail the install.
            SetWindowsRegionalFormatUS()

            ' Its HKCU date values are written after the en-US reset above has been applied and
            ' control.exe has exited.
            SetUSDateFormat()

            SetArabicSaudiSystemLocale()

            SetStatus("اكتمل تثبيت البرنامج بنجاح.")

            ' The success path branches on failedFiles: a warning box gives the failed count,
            ' otherwise an information box confirms completion.
            If failedFiles.Count > 0 Then

                Dim warningMessage As String =
            "تم إكمال التثبيت، ولكن توجد ملفات لم يتم تحميلها بنجاح." &
            Environment.NewLine & Environment.NewLine &
            "عدد الملفات التي حدث خطأ أثناء تحميلها: " &
            failedFiles.Count.ToString() &
            Environment.NewLine & Environment.NewLine &
            "راجع سجل التثبيت لمعرفة أسماء الملفات والأخطاء بالتفصيل."

                MessageBox.Show(
                warningMessage,
                "اكتمل التثبيت مع وجود تحذيرات",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )

            Else

                MessageBox.Show(
                "تم تثبيت البرنامج بنجاح." &
                Environment.NewLine & Environment.NewLine &
                "تم تثبيت ملفات البرنامج داخل app_Files." &
                Environment.NewLine &
                "تم تجهيز ملفات المتطلبات داخل Requirements." &
                Environment.NewLine &
                "تم التحقق من ReportViewer." &
                Environment.NewLine &
                "تم التحقق من MySQL." &
                Environment.NewLine &
                "لم يتم إنشاء أي Database أو Schema.",
                "اكتمل التثبيت",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information
            )

            End If

        Catch ex As Exception

            ' Any step's exception lands here; the progress bar is reset, the message is shown,
            ' and the full trace goes to the log.
            ProgressBar1.Value = 0

            lblStatus.Text = "فشل التثبيت."

            AddLog("========================================")
            AddErrorLog("فشل التثبيت.")
            AddErrorLog(ex.ToString())
            AddLog("========================================")

            MessageBox.Show(
                "حدث خطأ أثناء التثبيت:" &
                Environment.NewLine & Environment.NewLine &
                ex.Message,
                "خطأ في التثبيت",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )

        Finally

            ' Runs on every exit path, including the early Exit Sub for an empty install path.
            btnInstall.Enabled = True
            btnBrowse.Enabled = True
            txt_mysql_data_path.ReadOnly = False
            txt_mysql_setup_path.ReadOnly = False
            Me.txtInstallPath.ReadOnly = False
            Me.txtMySqlServiceName.ReadOnly = False
            Me.txtPort.ReadOnly = False

        End Try

    End Sub

End Class
