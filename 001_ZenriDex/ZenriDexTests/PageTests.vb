' Drives the methods the page calls on a freshly started form and checks what they return against
' rows, files and folders laid out here. Answer arms a 300 ms WinForms timer that ticks inside the
' next dialog's modal loop, fills the dialog in and presses its button, so it must be armed before
' the call that opens the dialog. Insert adds parameterized rows to a named database, Stored reads
' the settings row back, and Today reduces SendStats' answer for the current local day to one
' total per series label.
Imports System.Reflection
Imports Microsoft.Data.Sqlite

''' <summary>The page's calls into the blocker (window.external), made on the form as the page makes them.</summary>
Public Class PageTests
    Private Shared ReadOnly Files As String = Path.Combine(Path.GetTempPath(), "zenridex-page")

    ''' <summary>Answers the next dialog: a file dialog gets the name typed and Open/Save pressed, a folder
    ''' dialog gets the folder and OK, a message box OK.</summary>
    Private Shared Sub Answer(name As String)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               ' Any open form other than the blocker is taken as the dialog to
                               ' answer; the timer stops once one is found and keeps ticking until
                               ' then.
                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) Not TypeOf x Is Global.ZenriDex.ZenriDex).ToList()
                                   t.Stop()
                                   ' The editable combo box is the name field; the type chooser is
                                   ' a drop-down list and is left alone.
                                   Dim box = f.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList)
                                   If box IsNot Nothing Then box.Text = name
                                   If f.Controls.OfType(Of TreeView)().Any() Then
                                       ' A folder dialog shows a tree rather than a name field, so
                                       ' its FolderBrowserDialog is reached through the dialog
                                       ' form's non-public owner field and given the path.
                                       Dim owner = GetType(Form).Assembly.GetType("System.Windows.Forms.CommonDialog+DialogForm").GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                                       CType(owner, FolderBrowserDialog).SelectedPath = name
                                   End If
                                   f.Controls.OfType(Of Button)().First(Function(b) {"Open", "Save", "OK"}.Contains(b.Text)).PerformClick()
                               Next
                           End Sub
        t.Start()
    End Sub

    Private Shared Function Stored() As String
        Return CStr(Blocker.Query("data-app", "SELECT value FROM settings WHERE key = 'settings'"))
    End Function

    Private Shared Sub Insert(db As String, sql As String, ParamArray values As Object())
        Using connection = Blocker.Database(db), command As New SqliteCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ' Stats dates are local seconds since 1970; the page asks for whole local days in UTC seconds.
    Private Shared ReadOnly LocalNow As Long = CLng((DateTime.Now - New DateTime(1970, 1, 1)).TotalSeconds)
    ''' <summary>
    ''' Local seconds are floored to local midnight, then the UTC offset is taken off: at UTC+2 with
    ''' LocalNow = 100000, 100000 \ 86400 * 86400 = 86400, less 7200, gives 79200.
    ''' </summary>
    Private Shared ReadOnly TodayUtc As Double = (LocalNow \ 86400) * 86400 - TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalSeconds

    ''' <summary>
    ''' TodayUtc to TodayUtc + 86399 spans one whole local day; each series' total is the second
    ''' value of its first point, and the assertions show seconds turned to minutes.
    ''' </summary>
    Private Shared Function Today(form As Global.ZenriDex.ZenriDex, id As String, options As String) As Dictionary(Of String, Double)
        Dim series = Newtonsoft.Json.Linq.JArray.Parse(CStr(form.SendStats(id, options, "all", TodayUtc, TodayUtc + 86399)))
        Return series.ToDictionary(Function(s) CStr(s("label")), Function(s) CDbl(s("data")(0)(1)))
    End Function

    <Fact>
    Public Sub SettingsFromThePageAreStoredWithTheKeysTheBlockerDoesNotRead()
        Dim form = Blocker.Start()
        ' A key the blocker has no field for is added before show24hour, and the theme is changed
        ' so the reload can show the stored value.
        Dim page = form.SendSettings().Replace("""show24hour""", """pageOnly"":""kept"",""show24hour""").Replace("""theme"":""system""", """theme"":""dark""")
        form.GetSettings("not json")
        form.GetSettings(page)
        ' The row may be written after GetSettings returns, so it is polled for up to 50 × 100 ms.
        For i = 1 To 50
            If Stored().StartsWith("CTB") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.StartsWith("CTB17", Stored())
        ' Reloading from the database shows the theme came back from the stored row, and the
        ' unknown key is still sent to the page.
        form.ForceSettingsReload()
        Assert.Equal("dark", form.settings.Options.Theme)
        Assert.Contains("""pageOnly"":""kept""", form.SendSettings())
    End Sub

    <Fact>
    Public Sub StatisticsChartTheStoredRowsForEveryChart()
        Dim form = Blocker.Start()
        For Each row In {"stats VALUES (@0, 'youtube.com/watch', 120, 'alice')", "stats VALUES (@0, 'file:///home/a.html', 600, 'bob')", "statsBlocked VALUES (@0, 'x.com', 'bob')"}
            Insert("data-browser", "INSERT INTO " & row, LocalNow - 100)
        Next
        For Each row In {"statsApp VALUES (@0, 'c:/apps/tool.exe', 300, 'alice')", "statsTitle VALUES (@0, 'my doc', 180, 'alice')", "statsBlocked VALUES (@0, 'tool.exe', 'bob')", "statsBlockedTime VALUES (@0, 240, '0')"}
            Insert("data-helper", "INSERT INTO " & row, LocalNow - 100)
        Next
        Assert.Equal(4.0, Today(form, "web-app-blocked-time", "all")("blocked with no breaks"))
        Assert.Equal(1.0, Today(form, "web-app-blocked", "all")("apps blocked"))
        ' A /watch page counts under its domain: 120 s gives 2.
        Assert.Equal(2.0, Today(form, "web-top5", "Distractions")("youtube.com"))
        ' A file address is grouped under its scheme, file:, with 600 s giving 10.
        Assert.Equal(10.0, Today(form, "web-top10", "all")("file:"))
        Assert.Equal(2.0, Today(form, "web-search-domain", "tube")("youtube.com"))
        ' An app is listed by its file name, not its path: 300 s gives 5.
        Assert.Equal(5.0, Today(form, "app-top5", "all")("tool.exe"))
        Assert.Equal(5.0, Today(form, "app-top10", "all")("tool.exe"))
        Assert.Equal(5.0, Today(form, "app-search-name", "tool")("tool.exe"))
        Assert.Equal(3.0, Today(form, "app-search-title", "doc")("my doc"))
        Assert.Equal(New Dictionary(Of String, Double) From {{"", 0}}, Today(form, "app-search-name", ""))
        Assert.Equal("[]", form.SendStats("unknown", "all", "all", TodayUtc, TodayUtc))
        ' The scheme of a file search is matched in any case, as when the top list was made.
        Assert.Equal(10.0, Today(form, "web-search-domain", "FILE://")("file:///home/a.html"))
        Assert.Equal(2.0, Today(form, "web-search-domain", "FILE://")("all other websites"))

        Directory.CreateDirectory(Files)
        File.Delete(Path.Combine(Files, "stats.csv"))
        Answer(Path.Combine(Files, "stats.csv"))
        form.ExportStats("date,minutes" & vbLf & "1,2")
        Assert.Equal("date,minutes" & vbLf & "1,2", File.ReadAllText(Path.Combine(Files, "stats.csv")))
        ' The helper is started from the blocker's folder; the tests' folder has none.
        Assert.Throws(Of ComponentModel.Win32Exception)(Sub() form.DeleteStats())

        Dim distractions = form.settings.Blocks("Distractions")
        ' Enabling the block with a start at today's midnight and a Break of 15 puts it in the
        ' allowance update.
        distractions.Enabled = "true" : distractions.StartTime = DateTime.Now.ToString("yyyy,M,d,0,0") : distractions.Break = "15"
        Assert.Contains("""Distractions"":", form.SendAllowanceUpdate())
    End Sub

    <Fact>
    Public Sub ListsAndBlocksGoThroughTheFileDialogs()
        Dim form = Blocker.Start()
        Directory.CreateDirectory(Files)
        For Each old In Directory.GetFiles(Files) : File.Delete(old) : Next
        Dim urls = Path.Combine(Files, "urls.txt"), apps = Path.Combine(Files, "apps.ctbal"), blocks = Path.Combine(Files, "blocks.ctbbl")
        File.WriteAllLines(urls, {"a.com", "", vbTab & "say""hi\"})
        File.WriteAllLines(apps, {"file:C:\x.exe", "notes", "title:say ""hi"""})
        File.WriteAllText(blocks, " {}")
        ' The blank line is skipped, the tab and the trailing backslash are dropped, and the quote
        ' is escaped in the returned JSON.
        Answer(urls) : Assert.Equal("[""a.com"",""say\""hi""]", form.ImportUrlsFromFile())
        ' Only lines with a file: or title: prefix are kept, so notes is dropped; quotes and
        ' backslashes are escaped.
        Answer(apps) : Assert.Equal("[""file:C:\\x.exe"",""title:say \""hi\""""]", form.ImportApplicationsFromFile())
        File.WriteAllLines(apps, {"notes", vbTab})
        Answer(apps) : Assert.Equal("[]", form.ImportApplicationsFromFile())
        Answer(blocks) : Assert.Equal("error:blocks-invalid", form.ImportBlocks())
        Answer(Path.Combine(Files, "all.ctbbl")) : form.ExportBlocks("{""blocks"":{}}")
        Answer(Path.Combine(Files, "all.ctbbl")) : Assert.Equal("{""blocks"":{}}", form.ImportBlocks())
        Answer(Path.Combine(Files, "web.txt")) : form.ExportList("web", "my WORK block", "a.com")
        Assert.Equal("a.com", File.ReadAllText(Path.Combine(Files, "web.txt")))
        ' The chosen path comes back behind the kind asked for: file: plus the path, or folder:
        ' plus the folder with no trailing slash.
        Answer(urls) : Assert.Equal("file:" & urls, form.AddApplication("file"))
        Answer(Files) : Assert.Equal("folder:" & Files.TrimEnd("/"c), form.AddApplication("folder"))
    End Sub

    <Fact>
    Public Sub BrowserExtensionsAreListedInstalledAndLinked()
        Dim form = Blocker.Start()
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim roaming = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' Profile folders for three browsers are made under the user's own app-data folders and
        ' deleted in the Finally, even when an assertion fails.
        Dim chrome = local & "/Google/Chrome/User Data", brave = local & "/BraveSoftware/Brave-Browser/User Data", firefox = roaming & "/Mozilla/Firefox/Profiles/abc.default"
        Try
            Directory.CreateDirectory(chrome & "/Profile 2")
            File.WriteAllText(chrome & "/Local State", "{""profile"":{""info_cache"":{""Default"":{""name"":""A""},""Profile 2"":{""name"":""B""}},""last_used"":""Profile 2""}}")
            Directory.CreateDirectory(brave & "/Default")
            File.WriteAllText(brave & "/Local State", "{}")
            File.WriteAllText(brave & "/Default/Secure Preferences", "{""pganeibhckoanndahmnfggfoeofncnii"":{}}")
            Directory.CreateDirectory(firefox)
            File.WriteAllText(firefox & "/extensions.json", "{}")
            ' The third folder, whose Secure Preferences holds that one key, is left out of the
            ' list.
            Assert.Equal("chrome,firefox", CStr(Blocker.CallPrivate(form, "GetBrowserInstallList")))
            ' The last_used profile in Local State becomes the launch suffix kept for "chrome".
            Assert.Equal(" --profile-directory=""Profile 2""", CType(Blocker.Field(form, "startBrowserSuffix"), Dictionary(Of String, String))("chrome"))
        Finally
            Directory.Delete(local & "/Google", True) : Directory.Delete(local & "/BraveSoftware", True) : Directory.Delete(roaming & "/Mozilla", True)
        End Try

        ' No browser is installed: the extension's link goes to the clipboard.
        ' The stand-in installer, built into the repository's bin, beside the blocker as installed.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../bin/CTHostInstaller.exe"), AppDomain.CurrentDomain.BaseDirectory & "CTHostInstaller.exe", True)
        ' With no browser installed, the extension's help link is put on the clipboard.
        form.InstallBrowserExt("chrome")
        Assert.Equal("https://extensions-help.example/support/extensions/chrome/", Clipboard.GetText())
        ' RefreshBrowser shows a message box first, so an OK answer is armed.
        Answer("") : form.RefreshBrowser("firefox")
        Assert.Equal("https://extensions-help.example/support/extensions/firefox/", Clipboard.GetText())
        form.StartBrowser("msedge", False)
        Assert.Equal("https://extensions-help.example/support/extensions/edge/", Clipboard.GetText())

        ' The addresses open in the desktop's browser; one that can't be opened is only logged.
        form.InstallEdge() : form.InstallFirefox() : form.UpdateButton() : form.UpgradeButton() : form.StoryButton()
    End Sub

    <Fact>
    Public Sub ProductKeysAreRefusedWithoutTheLicenceServer()
        Dim form = Blocker.Start()
        ' A 24-letter key fails, a short letters-and-digits key gives update, and a key with a
        ' symbol, or none at all, fails.
        Assert.Equal("fail", form.CheckProductKey("ABCDEFGHIJKLMNOPQRSTUVWX"))
        Assert.Equal("update", form.CheckProductKey("abc123"))
        Assert.Equal("fail", form.CheckProductKey("abc12!"))
        Assert.Equal("fail", form.CheckProductKey(Nothing))
    End Sub

    <Fact>
    Public Sub TrayTextThemeZoomAndTheRest()
        Dim form = Blocker.Start()
        form.GetTrayText("Distractions" & vbLf & "2 hours left")
        ' GetTrayText puts the text, line break included, on the status form's label.
        Assert.Equal("Distractions" & vbLf & "2 hours left", CType(Blocker.Field(form, "statusFormLabel"), Label).Text)
        Assert.Equal(Blocker.Field(form, "lastTheme"), form.GetTheme())

        Dim key As New PreviewKeyDownEventArgs(Keys.D0 Or Keys.Control)
        Blocker.CallPrivate(form, "WebPreviewKeyDown", form.web, key)
        Dim reset = CInt(Blocker.Field(form, "zoom"))
        ' Up, up, down leaves the zoom one step above reset, which the last assertion shows is
        ' reset + 10.
        Blocker.CallPrivate(form, "WebPreviewKeyDown", form.web, New PreviewKeyDownEventArgs(Keys.Oemplus Or Keys.Control))
        Blocker.CallPrivate(form, "WebPreviewKeyDown", form.web, New PreviewKeyDownEventArgs(Keys.Oemplus Or Keys.Control))
        Blocker.CallPrivate(form, "WebPreviewKeyDown", form.web, New PreviewKeyDownEventArgs(Keys.OemMinus Or Keys.Control))
        ' SaveZoom stores reset + 10, Ctrl+0 then sets reset, and GetZoom brings back the saved
        ' reset + 10.
        form.SaveZoom()
        Blocker.CallPrivate(form, "WebPreviewKeyDown", form.web, key)
        Assert.Equal(reset, CInt(Blocker.Field(form, "zoom")))
        form.GetZoom()
        Assert.Equal(reset + 10, CInt(Blocker.Field(form, "zoom")))

        ' netsh's answer, as Windows prints it.
        Dim bin = Path.Combine(Files, "bin")
        Directory.CreateDirectory(bin)
        ' A shell script named netsh prints profile lines, and GetNetworks must keep the text
        ' after each colon.
        File.WriteAllText(Path.Combine(bin, "netsh"), "#!/bin/sh" & vbLf & "printf 'User profiles\n    All User Profile     : Home Net\n    All User Profile     : Cafe\n'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "netsh")).WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        ' PATH entries are joined with a colon here, so the script is found before any other
        ' netsh; the Finally restores PATH.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & searchPath)
        Try
            Assert.Equal("Home Net" & Environment.NewLine & "Cafe", form.GetNetworks())
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try

        Insert("data-service", "INSERT INTO apps VALUES (@0), (@1), (@2)", "C:\Program Files\WindowsApps\Foo_1.0\foo.exe", "C:\Windows\SystemApps\Bar\foo.exe", "bar.exe")
        ' Each path is cut to its file name and repeats are dropped, so the two foo.exe paths give
        ' one entry.
        Assert.Equal("[""foo.exe"",""bar.exe""]", form.GetUpdatedWin10List())

        form.OpenWindow(False)
        Assert.True(CBool(Blocker.Field(form, "appOpening")))
        form.ResetAppOpening(0).Wait()
        Assert.False(CBool(Blocker.Field(form, "appOpening")))
        form.web.WebBrowserShortcutsEnabled = True
        form.DisableShortcutsAfterShortDelay()
        Assert.False(form.web.WebBrowserShortcutsEnabled)
    End Sub
End Class
