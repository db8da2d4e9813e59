Imports System.ComponentModel
Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' The tray's jobs run through the form's own handlers: the quick-start menu, closing to the tray,
''' and the allowance timer over stats rows laid out here.
''' </summary>
Public Class TrayTests
    ''' <summary>Opens the tray menu as a right click does and returns the "Start block" submenu.</summary>
    Private Shared Function OpenStartMenu(form As Global.ZenriDex.ZenriDex) As ToolStripMenuItem
        Blocker.CallPrivate(form, "TrayMenu_Opening", Blocker.Field(form, "trayMenu"), New CancelEventArgs())
        Return CType(Blocker.Field(form, "startTimerList"), ToolStripMenuItem)
    End Function

    Private Shared Function Item(parent As ToolStripMenuItem, name As String) As ToolStripMenuItem
        Return parent.DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(i) i.Name = name)
    End Function

    Private Shared Function ParseTime(value As String) As Date
        Dim p = value.Split(","c).Select(Function(s) Integer.Parse(s)).ToArray()
        Return New Date(p(0), p(1), p(2), p(3), p(4), 0)
    End Function

    <Fact>
    Public Sub MenuStartsAWebsiteBlockLockedForTheChosenMinutes()
        Dim form = Blocker.Start()
        Dim list = OpenStartMenu(form)
        Assert.True(list.Enabled)
        Item(Item(list, "Distractions"), "30").PerformClick()

        Dim block = form.settings.Blocks("Distractions")
        Assert.Equal("true", block.Enabled)
        Assert.Equal(30.0, (ParseTime(block.Lock) - ParseTime(block.StartTime)).TotalMinutes)
        ' The start is stored, and the next opening offers no durations for the running block.
        Dim stored = CStr(Blocker.Query("data-app", "SELECT value FROM settings WHERE key = 'settings'"))
        Assert.Contains("""lock"":""" & block.Lock & """", CStr(GetType(Global.ZenriDex.ZenriDex).Assembly.GetType("ZenriDex.Tools").GetMethod("DeobfuscateString").Invoke(Nothing, {stored.Substring(5), 17})))
        Assert.False(Item(OpenStartMenu(form), "Distractions").Enabled)
    End Sub

    <Fact>
    Public Sub MenuStartsADeviceBlockTimedAfterItsConfirmation()
        Dim form = Blocker.Start()
        form.HandleCommandLineArguments({"", "-add-device-block", "Night"}, True)
        form.settings.Options.FrozenTurkeyMode = "true"
        Dim entry = Item(OpenStartMenu(form), "Frozen Turkey,Night")
        Assert.Equal("Night...", entry.Text)

        ' The confirmation is a modal box; a timer in its message loop answers Yes.
        Dim answer As New Timer With {.Interval = 300}
        AddHandler answer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text = "Device Block Confirmation").ToList()
                                        answer.Stop()
                                        box.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                    Next
                                End Sub
        answer.Start()
        Item(entry, "45").PerformClick()
        answer.Dispose()

        Dim block = form.settings.Blocks("Frozen Turkey,Night")
        Assert.Equal("true", block.Enabled)
        Assert.Equal(45.0, (ParseTime(block.Timer) - ParseTime(block.StartTime)).TotalMinutes)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowHidesItToTheTrayOnlyWhenCloseToTrayIsTrue()
        Dim form = Blocker.Start()
        Dim tray = CType(Blocker.Field(form, "tray"), NotifyIcon)
        form.OpenWindow(False)
        Assert.Equal("true", form.settings.Options.CloseToTray)
        form.Close()
        Application.DoEvents()
        Assert.False(form.IsDisposed)
        Assert.False(form.Visible)
        Assert.True(tray.Visible)
        ' Visible alone doesn't tell: the X window must be unmapped too.
        Dim xwininfo = Process.Start(New ProcessStartInfo("xwininfo", "-id " & form.Handle.ToString()) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Contains("IsUnMapped", xwininfo.StandardOutput.ReadToEnd())

        form.OpenWindow(False)
        form.settings.Options.CloseToTray = "false"
        form.Close()
        Assert.True(form.IsDisposed)
        Assert.False(tray.Visible)
    End Sub

    ''' <summary>Seconds since 1970 of the local minute k minutes from now, as the stats tables key them.</summary>
    Private Shared Function Minute(k As Integer) As Long
        Dim t = Date.Now.AddMinutes(k)
        Return CLng((New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, 0) - New Date(1970, 1, 1)).TotalSeconds)
    End Function

    <Fact>
    Public Sub AllowancesCountOnlyTheBlocksSitesSinceItStartedCappedAtAMinutePerMinute()
        Dim form = Blocker.Start()
        Dim started = Date.Now.AddMinutes(-30)
        Dim template = JsonConvert.SerializeObject(form.settings.Blocks("Distractions"))
        form.settings.Blocks.Clear()
        For Each pair In {({"allowance", "allowance,10,m,day,0,0,0"}), ({"typical", "15"}), ({"sessions", "sessions,3,day,0,0,0,0"}), ({"reward", "reward,30,10,day,0,0,0"})}
            Dim block = JsonConvert.DeserializeObject(Of Global.ZenriDex.Block)(template)
            block.Enabled = "true"
            block.Break = pair(1)
            block.Web = New List(Of String) From {"reddit.com", "youtube.com"}
            block.Exceptions.Add("*youtube.com/ok")
            block.StartTime = started.ToString("yyyy,M,d,H,m", CultureInfo.InvariantCulture)
            form.settings.Blocks.Add(pair(0), block)
        Next
        Dim user = Environment.UserName
        Using db = Blocker.Database("data-browser")
            For Each row In {(-60, "reddit.com", 60), (-10, "reddit.com", 50), (-10, "youtube.com", 40), (-10, "youtube.com/ok", 20), (-9, "www.reddit.com/r/x", 30), (-8, "notreddit.com", 45), (0, "reddit.com", 10)}
                Call New Microsoft.Data.Sqlite.SqliteCommand("INSERT INTO stats VALUES (" & Minute(row.Item1) & ", '" & row.Item2 & "', " & row.Item3 & ", '" & user & "')", db).ExecuteNonQuery()
            Next
        End Using
        Using db = Blocker.Database("data-helper")
            Call New Microsoft.Data.Sqlite.SqliteCommand("INSERT INTO statsApp VALUES (" & Minute(-20) & ", 'x.exe', 4000, '" & user & "')", db).ExecuteNonQuery()
        End Using

        ' The first tick of a minute, from its third second, recalculates; later ticks of that minute don't.
        While Date.Now.Second < 3 OrElse Date.Now.Second > 55
            Threading.Thread.Sleep(500)
        End While
        Blocker.CallPrivate(form, "CalculateAllowancesTimer_Tick", Nothing, EventArgs.Empty)
        Dim allowances = CType(Blocker.Field(form, "allowances"), Dictionary(Of String, String))
        ' Since the start: 40 (50 + 40 + 20 capped at 60, less the exception's 20 once, though it
        ' fits both sites) + 30 + 10 seconds; the row before the start and notreddit.com don't count.
        Assert.Equal("520", allowances("allowance"))
        Assert.Equal("820", allowances("typical"))
        ' One finished session (minutes -10, -9); the one still going (this minute) isn't counted yet.
        Assert.Equal("2", allowances("sessions"))
        ' floor((4000 - 80) / 1800) * 10 minutes = 1200 s earned, less 80 used, up to a whole minute.
        Assert.Equal("1140", allowances("reward"))
        Blocker.CallPrivate(form, "CalculateAllowancesTimer_Tick", Nothing, EventArgs.Empty)
        Assert.Same(allowances, Blocker.Field(form, "allowances"))
    End Sub

    <Fact>
    Public Sub AThemeChangeSwapsTheTrayIconForTheTaskbarsTheme()
        Dim form = Blocker.Start()
        Dim tray = CType(Blocker.Field(form, "tray"), NotifyIcon)
        Using personalize = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize")
            personalize.SetValue("AppsUseLightTheme", If(CStr(Blocker.Field(form, "lastTheme")) = "light", 1, 0))
            For Each light In {0, 1}
                personalize.SetValue("SystemUsesLightTheme", light)
                Blocker.CallPrivate(form, "ThemeChanged", Nothing, New Microsoft.Win32.UserPreferenceChangedEventArgs(Microsoft.Win32.UserPreferenceCategory.General))
                ' A dark taskbar gets the light icon, a light one the dark icon.
                Assert.Equal(light = 0, tray.Icon.ToBitmap().GetPixel(8, 8).R > 128)
            Next
            personalize.DeleteValue("SystemUsesLightTheme")
            personalize.DeleteValue("AppsUseLightTheme")
        End Using
    End Sub
End Class
