''' <summary>
''' The command line as a running blocker takes it from a second start: HandleCommandLineArguments
''' with the program path's empty slot first and secondInstance True, which reloads the stored row.
''' </summary>
Public Class CommandLineTests
    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so each test reinstalls the databases and gets
    ''' its own form, and nothing set in one test reaches another.
    ''' </summary>
    Private ReadOnly form As Global.ZenriDex.ZenriDex = Blocker.Start()

    ''' <summary>
    ''' Returns what the handler printed: Console.Out is swapped for a StringWriter and put back in
    ''' the Finally, so a throwing handler can't leave later output captured.
    ''' </summary>
    Private Function Send(ParamArray args As String()) As String
        Dim output As New StringWriter()
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            ' Slot 0 is the program path, so the switches start at index 1; Send("-list-blocks")
            ' passes {"", "-list-blocks"}.
            form.HandleCommandLineArguments({""}.Concat(args).ToArray(), True)
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub AddingBlocksAndSitesIsStored()
        Send("-add-block", "Work")
        Send("-add-device-block", "Night", "-sign-out")
        Send("-add", "Work", "-web", "https://www.example.com")
        Send("-add", "Work", "-exception", "docs.example.com")
        Assert.Contains("already used", Send("-add-block", "Work"))
        ' Device blocks are stored under their name prefixed with "Frozen Turkey," and take no
        ' sites.
        Assert.Contains("device block", Send("-add", "Frozen Turkey,Night", "-web", "x.com"))
        Assert.Equal({"example.com"}, form.settings.Blocks("Work").Web)
        Assert.Equal({"file://*.*", "docs.example.com"}, form.settings.Blocks("Work").Exceptions)
        ' The -sign-out switch is kept in Apps as frozen:logoff.
        Assert.Equal({"frozen:logoff"}, form.settings.Blocks("Frozen Turkey,Night").Apps)
        Assert.Contains("Night", Send("-list-blocks"))
        ' Each change is written back to the settings row in data-app, in the blocker's stored
        ' form.
        Assert.StartsWith("CTB17", CStr(Blocker.Query("data-app", "SELECT value FROM settings WHERE key = 'settings'")))
    End Sub

    <Fact>
    Public Sub ALockedBlockRefusesToStopUntilTheHelperEndsTheLock()
        Send("-add-block", "Work")
        Send("-start", "Work", "-lock", "30")
        Assert.Equal("true", form.settings.Blocks("Work").Enabled)
        ' The lock end is kept as five comma fields, the same yyyy,M,d,H,m layout written below.
        Assert.Equal(5, form.settings.Blocks("Work").Lock.Split(","c).Length)
        Assert.Contains("locked and can't be stopped", Send("-stop", "Work"))
        Assert.Contains("A lock is already set", Send("-start", "Work", "-random-text", "20"))
        Assert.Contains("locked and can't be stopped", Send("-stop", "ServiceHubHelperTimer", "Work"))
        Assert.Equal("true", form.settings.Blocks("Work").Enabled)
        ' The helper sends its stop once the lock's minute has come.
        form.settings.Blocks("Work").Lock = Now.AddMinutes(-1).ToString("yyyy,M,d,H,m")
        ' Send reloads the stored row, so the moved lock must be written first or the reload would
        ' bring back the old one.
        CallPrivate(form, "WriteSettingsToDatabase")
        Send("-stop", "ServiceHubHelperTimer", "Work")
        Assert.Equal("false", form.settings.Blocks("Work").Enabled)
        ' Ending the lock turns the block off and resets Lock to "none", so toggling starts it
        ' again.
        Assert.Equal("none", form.settings.Blocks("Work").Lock)
        Send("-toggle", "Work")
        Assert.Contains("Enabled", Send("-status", "Work"))
    End Sub

    <Fact>
    Public Sub APasswordLockNeedsBlockerPro()
        Send("-add-block", "Work")
        Assert.Equal("free", form.settings.Additional.ProStatus)
        Assert.Contains("requires Blocker Pro", Send("-start", "Work", "-password", "secret"))
        Assert.Equal("false", form.settings.Blocks("Work").Enabled)
    End Sub

    <Fact>
    Public Sub TheSettingsPasswordGuardsTheCommandLine()
        form.settings.Options.Password = "pw"
        form.settings.Options.PasswordStrict = "true"
        CallPrivate(form, "WriteSettingsToDatabase")
        ' With PasswordStrict "true" and a password set, every switch is refused, listing
        ' included, and nothing below changes.
        Assert.Contains("password protected", Send("-add-block", "Work"))
        Assert.Contains("password protected", Send("-start", "Distractions"))
        Assert.Contains("password protected", Send("-list-blocks"))
        Assert.False(form.settings.Blocks.ContainsKey("Work"))
        Assert.Equal("false", form.settings.Blocks("Distractions").Enabled)
    End Sub

    <Fact>
    Public Sub DeviceBlocksStartOnlyWithALockOrWhenScheduled()
        Send("-add-device-block", "Night")
        ' A device block refuses a plain start; given a lock, its end goes into Timer as five
        ' comma fields rather than into Lock.
        Assert.Contains("can't be started without a lock", Send("-start", "Night"))
        Send("-start", "Night", "-lock", "5")
        Assert.Equal("true", form.settings.Blocks("Frozen Turkey,Night").Enabled)
        Assert.Equal(5, form.settings.Blocks("Frozen Turkey,Night").Timer.Split(","c).Length)
        ' A lock of zero minutes starts a scheduled device block, as it does an ordinary one.
        Send("-add-block", "Work")
        Send("-start", "Work", "-lock", "0")
        Assert.Equal("true", form.settings.Blocks("Work").Enabled)
        Send("-add-device-block", "Evening")
        form.settings.Blocks("Frozen Turkey,Evening").Type = "scheduled"
        CallPrivate(form, "WriteSettingsToDatabase")
        Send("-start", "Evening", "-lock", "0")
        Assert.Equal("true", form.settings.Blocks("Frozen Turkey,Evening").Enabled)
    End Sub

    <Fact>
    Public Sub BreaksAndPauseAreStored()
        Send("-add-block", "Work")
        form.settings.Blocks("Work").Break = "delay,15,m,0,none,0,0,0,0,0,0"
        CallPrivate(form, "WriteSettingsToDatabase")
        Send("-start-delay-break", "Work")
        ' Starting the delay break swaps the fifth field's none for delay and a timestamp that
        ' begins with the year; stopping restores the string exactly.
        Assert.StartsWith("delay,15,m,0,delay," & Now.Year, form.settings.Blocks("Work").Break)
        Send("-stop-delay-break", "Work")
        Assert.Equal("delay,15,m,0,none,0,0,0,0,0,0", form.settings.Blocks("Work").Break)
        Send("-pause", "CTMsgHostOrServiceHubHelper", "start")
        ' A started pause is stored as six comma fields; stopping it sets Paused back to "false".
        Assert.Equal(6, form.settings.Additional.Paused.Split(","c).Length)
        Send("-pause", "CTMsgHostOrServiceHubHelper", "stop")
        Assert.Equal("false", form.settings.Additional.Paused)
    End Sub

    <Fact>
    Public Sub AFirstStartWithASwitchPrintsAndEnds()
        Blocker.Install()
        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZenriDex Blocker.exe"), "-list-blocks") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using blocker = Process.Start(start)
            Dim printed = blocker.StandardOutput.ReadToEnd()
            ' A first start given a switch prints its answer to standard output and exits; the
            ' test fails if that takes over 60 seconds.
            Assert.True(blocker.WaitForExit(60000))
            Assert.Contains("Distractions", printed)
        End Using
    End Sub
End Class
