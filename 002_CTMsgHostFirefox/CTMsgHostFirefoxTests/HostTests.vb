' Tests the browser host in two ways. FrameTests starts the built executable as a browser would,
' trading length-prefixed UTF-8 frames over its standard streams, against the shared data folder
' under the common application data directory. It then checks the rows that its timer flush leaves
' there. The other classes inherit HostFixture, so each test gets fresh databases and a fresh
' Settings, and they drive the module by reflection. They put settings or counters into its shared
' fields, call LoadSettings, SetBrowserString or WriteStatsToDatabase, and read back the settings,
' the parsed browser string or the rows. Cases that depend on the clock derive their inputs from
' the current time, and asserts whose meaning would change near midnight are guarded.
Imports System.Data.SQLite
Imports System.Text
Imports CTMsgHostFirefox
Imports Newtonsoft.Json.Linq

''' <summary>
''' The host as the browser starts it: frames on its standard input and output, against the data
''' folder (the schema is applied there first, as the helper's first run does).
''' </summary>
Public Class FrameTests
    ''' <summary>
    ''' Reads one frame: a 4-byte length in the machine's byte order, then that many UTF-8 bytes;
    ''' both reads loop because a pipe Read may return fewer bytes than asked.
    ''' </summary>
    Private Shared Function ReadFrame(s As Stream) As String
        Dim head(3) As Byte, got As Integer = 0
        While got < 4
            got += s.Read(head, got, 4 - got)
        End While
        ' The upper bound is length minus one, so the array holds exactly length bytes; a zero
        ' length gives an empty body.
        Dim body(BitConverter.ToInt32(head, 0) - 1) As Byte
        got = 0
        While got < body.Length
            got += s.Read(body, got, body.Length - got)
        End While
        Return Encoding.UTF8.GetString(body)
    End Function

    ''' <summary>
    ''' Writes the framing the host reads; the pause after each frame lets the host take it on its
    ''' own, unlike the burst below, which arrives in one write.
    ''' </summary>
    Private Shared Sub WriteFrame(s As Stream, message As String)
        Dim body As Byte() = Encoding.UTF8.GetBytes(message)
        s.Write(BitConverter.GetBytes(body.Length), 0, 4)
        s.Write(body, 0, body.Length)
        s.Flush()
        Threading.Thread.Sleep(300)
    End Sub

    <Fact>
    Sub SendsTheStateFrameReadsMessagesFlushesStatsAndEndsOnAnEmptyMessage()
        ' The executable finds its databases itself, so this test uses the real shared folder
        ' rather than the fixture's temporary one, and deletes its own rows in Finally.
        Dim data As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZenriDex")
        Directory.CreateDirectory(data)
        Dim browser As New SQLiteConnection("Data Source=" & Path.Combine(data, "data-browser.db") & ";Version=3;")
        browser.Open()
        For Each name As String In {"app", "browser", "helper"}
            ' Applies each schema before the host starts; the browser connection opened above
            ' stays open for the checks.
            Using c As New SQLiteConnection("Data Source=" & Path.Combine(data, "data-" & name & ".db") & ";Version=3;"), cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", "data-" & name & ".sql")), c)
                c.Open()
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' A fresh domain under the reserved .invalid name keeps these rows apart from earlier runs
        ' and real statistics, and lets the cleanup delete only them.
        Dim domain As String = "frame-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".invalid"
        Dim psi As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CTMsgHostFirefox.exe")) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' Under Mono this maps the host's backslash paths for managed file calls.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Try
            Using p As Process = Process.Start(psi)
                Dim output As Stream = p.StandardOutput.BaseStream, input As Stream = p.StandardInput.BaseStream
                ' The host is expected to send its state frame unprompted, before reading any
                ' message.
                Dim first As JObject = JObject.Parse(ReadFrame(output))
                Assert.Equal("5", CStr(first("version")))
                Assert.NotNull(first("blockListInfo"))
                ' The upper-case copy is expected to count under the lower-case domain: with the
                ' two frames after it, three stats messages give the 6 seconds asserted below, 2
                ' per message.
                WriteFrame(input, """stats@" & domain.ToUpperInvariant() & """")
                WriteFrame(input, """stats@" & domain & """")
                ' Frames that wait in the pipe together, a long one and a non-ASCII title among them.
                Dim burst As New MemoryStream()
                ' The 2100-character name counts under another domain, so it only shows that a
                ' long frame in the burst does not spoil the title frame after it.
                For Each message As String In {"""stats@" & domain & """", """stats@" & New String("x"c, 2100) & """", """titleStats@Ça " & domain & """"}
                    WriteFrame(burst, message)
                Next
                input.Write(burst.ToArray(), 0, CInt(burst.Length))
                input.Flush()
                ' The first timer tick (5 s) flushes the counted seconds, then re-sends the state.
                Assert.Equal("5", CStr(JObject.Parse(ReadFrame(output))("version")))
                Using cmd As New SQLiteCommand("SELECT SUM(seconds) FROM stats WHERE domain = @d", browser)
                    cmd.Parameters.AddWithValue("@d", domain)
                    Assert.Equal(6L, Convert.ToInt64(cmd.ExecuteScalar()))
                End Using
                Using cmd As New SQLiteCommand("SELECT SUM(seconds) FROM statsTitle WHERE title = @t", browser)
                    ' The title is looked up in lower case, so the host is expected to fold the
                    ' leading capital before storing.
                    cmd.Parameters.AddWithValue("@t", "ça " & domain)
                    Assert.Equal(2L, Convert.ToInt64(cmd.ExecuteScalar()))
                End Using
                ' A zero-length frame is the end signal: the host must exit by itself with code 0
                ' within 10 seconds.
                WriteFrame(input, "")
                input.Close()
                Assert.True(p.WaitForExit(10000))
                Assert.Equal(0, p.ExitCode)
            End Using
        Finally
            ' Runs even when an assert fails, so the shared database keeps none of this run's
            ' rows; the title is rebuilt in SQL with ||.
            Using cmd As New SQLiteCommand("DELETE FROM stats WHERE domain = @d; DELETE FROM statsTitle WHERE title = 'ça ' || @d", browser)
                cmd.Parameters.AddWithValue("@d", domain)
                cmd.ExecuteNonQuery()
            End Using
            browser.Dispose()
        End Try
    End Sub
End Class

Public Class SettingsRowTests
    Inherits HostFixture

    ''' <summary>The blocker's ObfuscateString: "CTB", the key, then hex of each UTF-8 byte plus the key.</summary>
    Private Shared Function Ctb(json As String, k As Integer) As String
        ' Each byte is shifted by the key modulo 256 and written as two upper-case hex digits;
        ' with key 17 the leading '{', byte 123, becomes 140, written 8C, so the row starts
        ' CTB178C.
        Return "CTB" & k & String.Concat(Encoding.UTF8.GetBytes(json).Select(Function(b) ((b + k) Mod 256).ToString("X2")))
    End Function

    <Fact>
    Sub ReadsTheRowInTheBlockersCtbFormAndPlainJson()
        Dim json As String = "{""blocks"":{""Café"":{""enabled"":""true"",""web"":[""example.com""]}},""settings"":{""statsEnabled"":""true""},""additional"":{""paused"":""true""}}"
        ' Keys 17 and 99 both give two-digit prefixes, the plain row shows unprefixed JSON is read
        ' too, and "Café" puts a two-byte UTF-8 character into the shifted bytes.
        For Each row As String In {Ctb(json, 17), Ctb(json, 99), json}
            ' Resetting before each load keeps an assert from passing on what the previous round
            ' loaded.
            SetField("currentSettings", New Settings)
            Exec(Db("app"), "INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @p0)", row)
            CallHost("LoadSettings")
            Dim s As Settings = CType(GetField("currentSettings"), Settings)
            Assert.Equal({"example.com"}, s.Blocks("Café").Web)
            Assert.Equal("true", s.Options.StatsEnabled)
            Assert.Equal("true", s.Additional.Paused)
        Next
        ' Another schema version: the settings in use stay.
        Exec(Db("app"), "PRAGMA user_version = 3")
        SetField("currentSettings", New Settings)
        CallHost("LoadSettings")
        ' The row still holds readable JSON, so empty blocks show that the fresh Settings set just
        ' before was left in place.
        Assert.Empty(CType(GetField("currentSettings"), Settings).Blocks)
    End Sub
End Class

Public Class BlockListTests
    Inherits HostFixture

    <Fact>
    Sub ListsBlocksForAllOrThisUserNeverFrozenTurkeyAndPassesTheFlags()
        Dim mine As Block = Continuous("none", "mine.example")
        mine.Users = "custom" : mine.CustomUsers.Add(Environment.UserName)
        Dim theirs As Block = Continuous("none", "theirs.example")
        theirs.Users = "custom" : theirs.CustomUsers.Add("someone-else")
        Dim off As Block = Continuous("none", "off.example")
        off.Enabled = "false"
        Dim s As New Settings
        s.Additional.Paused = "true" : s.Additional.ProStatus = "pro" : s.Options.StatsStrict = "true"
        Dim f As JObject = Frame(New Dictionary(Of String, Block) From {{"All", Continuous("none", "all.example")}, {"Mine", mine}, {"Theirs", theirs}, {"Frozen Turkey", Continuous("none", "ft.example")}, {"Off", off}}, s)
        ' Order follows the dictionary's insertion; the other user's block and the one named
        ' Frozen Turkey are left out, while the disabled one is still sent with an empty list.
        Assert.Equal({"All", "Mine", "Off"}, CType(f("blockListInfo")("blocks"), JObject).Properties().Select(Function(p) p.Name))
        Assert.Equal({"all.example"}, Info(f, "All")("blockList").ToObject(Of String()))
        Assert.Equal({"mine.example"}, Info(f, "Mine")("blockList").ToObject(Of String()))
        Assert.Empty(Info(f, "Off")("blockList"))
        ' ProStatus goes out under the key isPro.
        Assert.Equal({"true", "pro", "true"}, {CStr(f("paused")), CStr(f("isPro")), CStr(f("statsStrict"))})
    End Sub

    <Fact>
    Sub SendsExceptionsTitlesOnlyAndTheLock()
        Dim b As Block = Continuous("none", "example.com")
        b.Exceptions.Add("docs.example.com")
        ' Only the title: entry reaches titleList, with just its first prefix removed, so the
        ' colon inside "Cat: videos" stays; the file: entry does not appear there.
        b.Apps.AddRange({"title:Cat: videos", "file:game.exe"})
        b.Lock = "password" : b.Password = "sécret"
        Dim r As Block = Continuous("none", "r.example")
        r.Lock = "randomText" : r.RandomTextLength = "40"
        Dim f As JObject = Frame(New Dictionary(Of String, Block) From {{"B", b}, {"R", r}})
        Assert.Equal({"docs.example.com"}, Info(f, "B")("exceptionList").ToObject(Of String()))
        Assert.Equal({"Cat: videos"}, Info(f, "B")("titleList").ToObject(Of String()))
        ' The password is sent as Base64 of its UTF-8 bytes; the accented character makes the
        ' encoding matter.
        Assert.Equal(Convert.ToBase64String(Encoding.UTF8.GetBytes("sécret")), CStr(Info(f, "B")("password")))
        ' A random-text lock carries its length and an empty password.
        Assert.Equal({"randomText", "40", ""}, {CStr(Info(f, "R")("lock")), CStr(Info(f, "R")("randomTextLength")), CStr(Info(f, "R")("password"))})
    End Sub

    ''' <summary>
    ''' Each window is "day,hour,minute-day,hour,minute"; the parts hold only digits and commas, so
    ''' the one dash is the separator.
    ''' </summary>
    Private Shared Function Scheduled(ParamArray windows() As String) As Block
        Dim b As Block = Continuous("none", "s.example")
        b.Type = "schedule"
        For Each w As String In windows
            Dim parts As String() = w.Split("-"c)
            b.Schedule.Add(New Schedule With {.StartTime = parts(0), .EndTime = parts(1), .Break = "none"})
        Next
        Return b
    End Function

    <Fact>
    Sub ScheduleBlocksOnlyInsideTodaysWindows()
        ' Days follow DayOfWeek, 0 for Sunday; other is tomorrow, wrapping 6 to 0.
        Dim t As Date = Now, d As Integer = t.DayOfWeek, other As Integer = (d + 1) Mod 7
        Dim blocks As New Dictionary(Of String, Block) From {
            {"WholeDay", Scheduled(d & ",0,0-" & d & ",0,0")},
            {"OtherDay", Scheduled(other & ",0,0-" & other & ",0,0")},
            {"Ended", Scheduled(d & ",0,0-" & d & "," & t.Hour & "," & t.Minute)},
            {"LaterToday", Scheduled(other & ",0,0-" & other & ",0,0", d & ",23,59-" & d & ",0,0")}}
        Dim f As JObject = Frame(blocks)
        Assert.Equal({"s.example"}, Info(f, "WholeDay")("blockList").ToObject(Of String()))
        Assert.Empty(Info(f, "OtherDay")("blockList"))
        ' Ended runs from midnight to the current minute, e.g. 0:00 to 14:30 at 14:30, so it must
        ' be over now; at 0:00 its end would mean the whole day instead.
        If t.TimeOfDay.TotalMinutes >= 1 Then Assert.Empty(Info(f, "Ended")("blockList")) ' an end of 0:00 is the day's end
        ' LaterToday's second window starts at 23:59, minute 1439, so before then the block must
        ' be idle; its first window lies on another day.
        If t.TimeOfDay.TotalMinutes < 1439 Then Assert.Empty(Info(f, "LaterToday")("blockList"))
    End Sub

    <Fact>
    Sub PomodoroBreakEmptiesTheListsAndCountsDown()
        ' The pomodoro period starts at the block's start, clamped to today's midnight.
        Dim startedAgo As Func(Of Integer, Block) = Function(minutes)
                                                        Dim s As Date = Now.AddMinutes(-minutes)
                                                        ' "25,5" gives 25 minutes of work then 5 of break, a
                                                        ' 30-minute cycle, as the values asserted below
                                                        ' show.
                                                        Dim b As Block = Continuous("25,5", "p.example")
                                                        b.StartTime = String.Join(",", s.Year, s.Month, s.Day, s.Hour, s.Minute)
                                                        Return b
                                                    End Function
        Dim f As JObject = Nothing, minute As Integer = -1
        ' The three starts and the host's clock must fall in one minute, or the remaining minutes
        ' would be off by one.
        While minute <> Now.Minute ' built again if the minute turned meanwhile
            minute = Now.Minute
            f = Frame(New Dictionary(Of String, Block) From {{"Work", startedAgo(0)}, {"Break", startedAgo(27)}, {"Turn", startedAgo(55)}})
        End While
        Assert.Equal({"work", "25"}, {CStr(Info(f, "Work")("pomodoroPeriodState")), CStr(Info(f, "Work")("pomodoroPeriodRemaining"))})
        Assert.Equal({"p.example"}, Info(f, "Work")("blockList").ToObject(Of String()))
        If Now.TimeOfDay.TotalMinutes >= 56 Then ' earlier in the day these starts fall on yesterday and are clamped to midnight
            ' 27 minutes into a 30-minute cycle is 2 into the break, leaving 3; 55 is 25 into the
            ' second cycle, the break's first minute, leaving 5.
            Assert.Equal({"break", "3"}, {CStr(Info(f, "Break")("pomodoroPeriodState")), CStr(Info(f, "Break")("pomodoroPeriodRemaining"))})
            Assert.Empty(Info(f, "Break")("blockList"))
            Assert.Equal({"break", "5"}, {CStr(Info(f, "Turn")("pomodoroPeriodState")), CStr(Info(f, "Turn")("pomodoroPeriodRemaining"))})
        End If
        ' A "0,0" break throws: the browser then gets no blocks at all.
        Assert.Empty(Frame(New Dictionary(Of String, Block) From {{"Zero", Continuous("0,0", "z.example")}})("blockListInfo"))
    End Sub

    <Fact>
    Sub AllowanceHidesTheListsUntilUsedUpCountingEachMinuteOnce()
        ' Midnight today as a date key; each row below sits at that key plus 60 per minute.
        Dim m As Long = Key(Today)
        Dim add As Action(Of Long, String, Integer, String) = Sub(minute, domain, seconds, user) Exec(Db("browser"), "INSERT INTO stats (date, domain, seconds, user) VALUES (@p0, @p1, @p2, @p3)", m + 60 * minute, domain, seconds, user)
        Dim userName As String = Environment.UserName
        add(0, "video.example", 40, userName) : add(0, "www.video.example", 35, userName)          ' capped: 60
        add(1, "video.example", 50, userName) : add(1, "docs.video.example", 30, userName)         ' 80, capped 60, less the exception's 30
        add(2, "video.example", 60, "someone-else")                                      ' counts for all users only
        add(-1, "video.example", 60, userName) : add(3, "unrelated.example", 60, userName)          ' yesterday, another site
        ' The title row sits in the helper database at minute 4, and "cat videos" matches the
        ' blocks' title:cat* pattern.
        Exec(Db("helper"), "INSERT INTO statsTitle (date, title, seconds, user) VALUES (@p0, 'cat videos', 20, @p1)", m + 240, userName)
        ' A break of "15" gives a 15-minute allowance, 900 seconds.
        Dim forAll As Block = Continuous("15", "video.example")
        forAll.Exceptions.Add("docs.video.example") : forAll.Apps.Add("title:cat*")
        Dim forMe As Block = Continuous("15", "video.example")
        forMe.Exceptions.Add("docs.video.example") : forMe.Apps.Add("title:cat*")
        forMe.Users = "custom" : forMe.CustomUsers.Add(userName)
        Dim f As JObject = Frame(New Dictionary(Of String, Block) From {{"All", forAll}, {"Me", forMe}})
        ' All: 60 + 30 + 60 + 20 = 170 used, 900 - 170 = 730; Me drops the other user's 60, so 110
        ' used and 790 left; yesterday's row and the unrelated domain count for neither.
        Assert.Equal({"900", "730"}, {CStr(Info(f, "All")("allowance")), CStr(Info(f, "All")("allowanceRemaining"))})
        Assert.Equal("790", CStr(Info(f, "Me")("allowanceRemaining")))
        ' While allowance remains the list is sent empty, so the site is not blocked yet.
        Assert.Empty(Info(f, "All")("blockList"))
        ' Twelve full minutes add 720 s, leaving 10 of All's 730.
        For minute As Integer = 5 To 16
            add(minute, "video.example", 60, userName)
        Next
        add(17, "video.example", 10, userName)                                                 ' exactly the 900 s allowed
        f = Frame(New Dictionary(Of String, Block) From {{"All", forAll}})
        Assert.Equal("0", CStr(Info(f, "All")("allowanceRemaining")))
        ' With nothing left the list is sent and the site is blocked.
        Assert.Equal({"video.example"}, Info(f, "All")("blockList").ToObject(Of String()))
    End Sub
End Class

Public Class StatsFlushTests
    Inherits HostFixture

    <Fact>
    Sub FlushFilesSecondsUnderThePreviousMinuteAddsUpAndClears()
        ' The counters are taken by reference, so filling them here is what the flush sees, and
        ' its clearing shows up here.
        Dim stats As Dictionary(Of String, Integer) = CType(GetField("stats"), Dictionary(Of String, Integer))
        Dim blocked As Dictionary(Of String, List(Of String)) = CType(GetField("blocked"), Dictionary(Of String, List(Of String)))
        ' Start of the previous minute, taken before and after the flushes, so the range check
        ' holds even if the minute turns between them.
        Dim before As Long = Key(Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute)) - 60
        stats("video.example") = 6
        ' VB strings have no escapes: the key holds two backslashes, which the flush is expected
        ' to store as "@".
        stats("user\\example.com") = 2
        CType(GetField("statsStrict"), Dictionary(Of String, Integer))("strict.example") = 4
        CType(GetField("statsTitle"), Dictionary(Of String, Integer))("cat videos") = 8
        CType(GetField("statsTitleStrict"), Dictionary(Of String, Integer))("dog videos") = 10
        ' Each timestamp in the list is expected to become its own statsBlocked row with that
        ' date.
        blocked("blocked.example") = New List(Of String) From {"1700000000", "1700000007"}
        CallHost("WriteStatsToDatabase")
        stats("video.example") = 4
        ' The second flush must add to the seconds already stored for the domain: 6 + 4 = 10.
        CallHost("WriteStatsToDatabase")
        Dim after As Long = Key(Now.Date.AddHours(Now.Hour).AddMinutes(Now.Minute)) - 60
        Dim b As SQLiteConnection = Db("browser")
        Dim u As String = Environment.UserName
        Assert.Equal(10L, Exec(b, "SELECT SUM(seconds) FROM stats WHERE domain = 'video.example' AND user = @p0", u))
        Assert.InRange(CLng(Exec(b, "SELECT MIN(date) FROM stats")), before, after)
        Assert.Equal(2L, Exec(b, "SELECT seconds FROM stats WHERE domain = 'user@example.com'"))
        Assert.Equal(4L, Exec(b, "SELECT seconds FROM statsStrict WHERE domain = 'strict.example'"))
        Assert.Equal(8L, Exec(b, "SELECT seconds FROM statsTitle WHERE title = 'cat videos'"))
        Assert.Equal(10L, Exec(b, "SELECT seconds FROM statsTitleStrict WHERE title = 'dog videos'"))
        ' group_concat over an ordered subquery gives the dates in a fixed order to compare.
        Assert.Equal("1700000000,1700000007", Exec(b, "SELECT group_concat(date) FROM (SELECT date FROM statsBlocked WHERE domain = 'blocked.example' ORDER BY date)"))
        ' Both counters must be empty after the flush, so a later flush cannot count them twice.
        Assert.Empty(stats)
        Assert.Empty(blocked)
    End Sub
End Class
