' Runs as a browser native-messaging host. It reads length-prefixed messages from standard input,
' tallies usage and block events in memory, starts helper programs for some commands, and
' regularly writes a JSON description of the active blocks to standard output. Main opens three
' SQLite databases, loads settings, checks the Firefox private-browsing policy, sends one message
' at once and starts a 5-second timer before entering its read loop. Each timer tick may reload
' settings, flush the tallies into the browser database, rebuild the block state and send it. The
' read loop and the flush share the five tally dictionaries through a lock on blocked.
Imports System.IO
Imports System.Text
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Friend Module CTMsgHostChromeModule

    ''' <summary>
    ''' Replaced on each successful LoadSettings. It starts as a default instance, so the timer path
    ''' always has an object to read before any settings row is found.
    ''' </summary>
    Dim currentSettings As Settings = New Settings
    ''' <summary>
    ''' Starts at DateTime's default value, which no real file time equals, so the first timer tick
    ''' always sees a change and refreshes.
    ''' </summary>
    Dim lastSettingsWriteTime As DateTime
    ''' <summary>
    ''' Kept as the text "true" or "false" because it is pasted directly between quotes in the JSON
    ''' payload. Only SetIncognito changes it.
    ''' </summary>
    Dim ignoreIncognito As String = "false"
    ''' <summary>
    ''' The startup payload has an empty block list and every option off. It is built during module
    ''' initialisation, before SetIncognito runs, so it always carries ignoreIncognito "false" until
    ''' SetBrowserString rebuilds it.
    ''' </summary>
    Dim browserString As String = "{""version"": ""5"", ""paused"": ""false"", ""blockListInfo"": {}, ""statsStrict"": ""false"", ""statsEnabled"": ""false"", ""statsEnabledIncognito"": ""false"", ""blockEmbedded"": ""false"", ""blockCharity"": ""false"", ""blockInactive"": ""false"", ""forceAllowFile"": ""false"", ""isPro"": ""free"", ""ignoreIncognito"": """ & ignoreIncognito & """}"
    ''' <summary>
    ''' Maps a lowercased domain to a running count. Each "stats" message adds 2, and the flush adds
    ''' the count to the seconds column of the stats table.
    ''' </summary>
    Dim stats As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Same scheme as stats, but keyed by lowercased page title and flushed into statsTitle.
    ''' </summary>
    Dim statsTitle As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Same scheme for "strictStats" messages, flushed into statsStrict.
    ''' </summary>
    Dim statsStrict As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Same scheme for "titleStrictStats" messages, flushed into statsTitleStrict.
    ''' </summary>
    Dim statsTitleStrict As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Maps a domain to the Unix-second timestamps of its block events. This object is also the
    ''' lock that guards all five tally dictionaries between Main and the timer's flush.
    ''' </summary>
    Dim blocked As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Minute of the hour (0 to 59) at which the last refresh happened. UpdateBrowserString
    ''' compares it with the current minute so that a full refresh happens once per minute.
    ''' </summary>
    Dim lastBrowserStringUpdateMinute As Integer = 0
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so its work runs alongside
    ''' Main's blocking read loop.
    ''' </summary>
    Dim updateBrowserStringTimer As Timers.Timer = New Timers.Timer
    ''' <summary>
    ''' dbBrowser receives the flushed stats, statsStrict, statsTitle, statsTitleStrict and
    ''' statsBlocked rows. GetSecondsSpentOn reads the web stats back from it.
    ''' </summary>
    Dim dbBrowser As SQLiteConnection = New SQLiteConnection("Data Source=" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-browser.db;Version=3;")
    ''' <summary>
    ''' GetSecondsSpentOn reads the statsApp, statsAppStrict, statsTitle and statsTitleStrict tables
    ''' from dbHelper.
    ''' </summary>
    Dim dbHelper As SQLiteConnection = New SQLiteConnection("Data Source=" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-helper.db;Version=3;")
    ''' <summary>
    ''' dbApp holds the settings row and the user_version that LoadSettings checks. Its file's write
    ''' time is what UpdateBrowserString watches for changes.
    ''' </summary>
    Dim dbApp As SQLiteConnection = New SQLiteConnection("Data Source=" & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-app.db;Version=3;")

    ''' <summary>
    ''' The order matters. The databases must be open before LoadSettings queries dbApp, and
    ''' SetIncognito must run before SetBrowserString so the policy flag reaches the first payload.
    ''' The browser is sent one payload before the timer starts.
    ''' </summary>
    Sub Main()
        OpenDatabases()
        LoadSettings()
        SetIncognito()
        SetBrowserString()
        SendDataToBrowser()
        StartTimers()

        ' When standard input is closed, Read returns an empty string, and that string leads to
        ' EndGracefully below.
        Dim input As String = Read()
        While input IsNot Nothing
            Try
                ' The timer thread's flush copies and clears the same dictionaries under this lock.
                SyncLock blocked
                    If input <> "" Then
                        If input.StartsWith("""blocked") Then
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\""", """").Replace("\\@", "\\"), {"@"})
                            ' The current local time, truncated to whole seconds, is taken as
                            ' seconds since 1970. "F0" formats it as a whole number, which is the
                            ' scale used by the date column.
                            Dim dateString As String = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second, 0).Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
                            ' Several events for one domain each append their own timestamp.
                            ' Events in the same second produce equal strings, and the INSERT OR
                            ' IGNORE in the flush decides how those are kept.
                            If blocked.ContainsKey(inputParts(1)) Then
                                blocked(inputParts(1)).Add(dateString)
                            Else
                                blocked.Add(inputParts(1), {dateString}.ToList)
                            End If
                        ElseIf input.StartsWith("""stats") Then
                            ' Lowercasing the value merges differently cased reports of the same
                            ' domain into a single key before counting.
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\""", """").Replace("\\@", "\\").ToLowerInvariant, {"@"})
                            If stats.ContainsKey(inputParts(1)) Then
                                stats(inputParts(1)) += 2
                            Else
                                stats.Add(inputParts(1), 2)
                            End If
                        ElseIf input.StartsWith("""strictStats") Then
                            ' Same parsing as "stats". Note that "strictStats" does not begin with
                            ' "stats", so it reaches this branch and is not taken by the one
                            ' above.
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\""", """").Replace("\\@", "\\").ToLowerInvariant, {"@"})
                            If statsStrict.ContainsKey(inputParts(1)) Then
                                statsStrict(inputParts(1)) += 2
                            Else
                                statsStrict.Add(inputParts(1), 2)
                            End If
                        ElseIf input.StartsWith("""titleStats") Then
                            ' Titles are lowercased as well, which matches the lowercased LIKE
                            ' patterns that GetSecondsSpentOn builds from "title:" entries.
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\""", """").Replace("\\@", "\\").ToLowerInvariant, {"@"})
                            If statsTitle.ContainsKey(inputParts(1)) Then
                                statsTitle(inputParts(1)) += 2
                            Else
                                statsTitle.Add(inputParts(1), 2)
                            End If
                        ElseIf input.StartsWith("""titleStrictStats") Then
                            ' Tallied separately from titleStats and flushed into the
                            ' statsTitleStrict table.
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\""", """").Replace("\\@", "\\").ToLowerInvariant, {"@"})
                            If statsTitleStrict.ContainsKey(inputParts(1)) Then
                                statsTitleStrict(inputParts(1)) += 2
                            Else
                                statsTitleStrict.Add(inputParts(1), 2)
                            End If
                        ElseIf input.StartsWith("""open-blocker") Then
                            ' Both helper commands start an executable from this program's own
                            ' folder and pass a single flag.
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ServiceHub.Helper.exe", "-open-blocker")
                        ElseIf input.StartsWith("""pause") Then
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ServiceHub.Helper.exe", "-pause")
                        ElseIf input.StartsWith("""add-block") Then
                            ' Unlike the stats branches, \" is not unescaped before splitting.
                            ' Each part has the "\\" placeholder turned back into @ and its
                            ' JSON-escaped quotes reduced to plain quotes. QuoteArgument then
                            ' wraps each part as a single command-line argument.
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\\@", "\\"), {"@"})
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ZenriDex Blocker.exe", "-add " & QuoteArgument(inputParts(1).Replace("\\", "@").Replace("\""""", "\""").Replace("\""", """")) & " -web " & QuoteArgument(inputParts(2).Replace("\\", "@").Replace("\""""", "\""").Replace("\""", """")))
                        ElseIf input.StartsWith("""start-block") Then
                            ' Only the second field is passed on, after the same placeholder and
                            ' quote handling as add-block.
                            Dim inputParts As String() = Tools.Split(input.Trim(""""c).Replace("\\@", "\\"), {"@"})
                            Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ZenriDex Blocker.exe", "-start " & QuoteArgument(inputParts(1).Replace("\\", "@").Replace("\""""", "\""").Replace("\""", """")))
                        End If
                    Else
                        ' An empty message, including the one Read produces after input closes,
                        ' ends the process.
                        EndGracefully()
                    End If
                End SyncLock
            Catch ex As Exception
                ' A failing message, such as one without an "@" so that inputParts(1) is out of
                ' range, is logged. The loop then reads the next message, and SyncLock releases
                ' the lock even when an exception is thrown.
                WriteError(ex)
            End Try
            input = Read()
        End While
    End Sub

    ''' <summary>
    ''' Cancel is called before Close so that any command running on each connection is interrupted
    ''' first. All errors are ignored, because End terminates the process immediately in every case.
    ''' </summary>
    Private Sub EndGracefully()
        Try
            dbApp.Cancel()
            dbBrowser.Cancel()
            dbHelper.Cancel()

            dbApp.Close()
            dbBrowser.Close()
            dbHelper.Close()

            updateBrowserStringTimer.Stop()
        Catch ex As Exception

        End Try

        End
    End Sub

    ''' <summary>
    ''' With AutoReset on, the timer fires every 5 seconds until EndGracefully stops it. VB's
    ''' relaxed delegate conversion lets the parameterless UpdateBrowserString handle Elapsed.
    ''' </summary>
    Private Sub StartTimers()
        Try
            updateBrowserStringTimer.Interval = 5000
            updateBrowserStringTimer.AutoReset = True
            AddHandler updateBrowserStringTimer.Elapsed, AddressOf UpdateBrowserString
            updateBrowserStringTimer.Start()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All three opens share one Try block. If one connection fails to open, the connections after
    ''' it are left closed, and the error is logged. Later queries on a closed connection then fail
    ''' inside their own Try blocks.
    ''' </summary>
    Private Sub OpenDatabases()
        Try
            dbBrowser.Open()
            dbHelper.Open()
            dbApp.Open()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Either the machine-wide or the per-user Firefox policy with DisablePrivateBrowsing = 1 sets
    ''' the flag to "true". Nothing sets it back to "false", and it is only checked at startup. A
    ''' missing key returns Nothing and is skipped. A value that CInt cannot convert throws and is
    ''' silently ignored.
    ''' </summary>
    Private Sub SetIncognito()
        Try
            Using policyKey As Microsoft.Win32.RegistryKey = GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox")
                If policyKey IsNot Nothing AndAlso policyKey.GetValue("DisablePrivateBrowsing") IsNot Nothing AndAlso CInt(policyKey.GetValue("DisablePrivateBrowsing")) = 1 Then
                    ignoreIncognito = "true"
                End If
            End Using
        Catch ex As Exception

        End Try

        Try
            Using policyKey As Microsoft.Win32.RegistryKey = GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox")
                If policyKey IsNot Nothing AndAlso policyKey.GetValue("DisablePrivateBrowsing") IsNot Nothing AndAlso CInt(policyKey.GetValue("DisablePrivateBrowsing")) = 1 Then
                    ignoreIncognito = "true"
                End If
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadSettings()
        Try
            ' Only schema version 4 is read. With any other user_version, or on an error, the
            ' previous currentSettings is kept.
            Dim version As Integer = CInt(New SQLiteCommand("PRAGMA user_version", dbApp).ExecuteScalar())
            If version = 4 Then
                Dim setting As String = TryCast(New SQLiteCommand("SELECT value from settings where key = 'settings'", dbApp).ExecuteScalar(), String)
                If setting IsNot Nothing AndAlso setting <> "" Then
                    ' The blocker stores the row as "CTB", a 2-digit key and hex bytes (see its
                    ' LoadSettings); Tools' DeobfuscateString reads it back.
                    If setting.StartsWith("CTB") Then
                        ' The two characters after the "CTB" prefix are parsed as the integer key,
                        ' and everything from index 5 onward is the payload. For example, a row
                        ' that starts "CTB07" gives key 7.
                        setting = DeobfuscateString(setting.Substring(5), Integer.Parse(setting.Substring(3, 2)))
                    End If
                    ' Passing currentSettings as the template makes Json.NET deserialize into the
                    ' Settings type. A missing or empty row leaves the previous settings in place.
                    currentSettings = JsonConvert.DeserializeAnonymousType(setting, currentSettings)
                End If
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This is the timer handler, and the order of its steps matters. Settings load first, because
    ''' the flush checks currentSettings. The flush runs before SetBrowserString so that
    ''' GetSecondsSpentOn counts the seconds just written.
    ''' </summary>
    Private Sub UpdateBrowserString()
        Try
            Dim settingsWriteTime As DateTime = File.GetLastWriteTime(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-app.db")
            ' A refresh happens once per new minute, from second 5 on, or whenever data-app.db's
            ' write time changes. Example: the last refresh was in minute 14. A tick at 10:15:03
            ' is skipped, the tick at 10:15:05 refreshes and records 15, and later ticks in minute
            ' 15 skip unless the file changes. VB's And and Or evaluate both sides.
            If ((Not Now.Minute = lastBrowserStringUpdateMinute) And (Now.Second >= 5)) Or (settingsWriteTime <> lastSettingsWriteTime) Then
                LoadSettings()
                WriteStatsToDatabase()
                SetBrowserString()
                SendDataToBrowser()
                lastBrowserStringUpdateMinute = Now.Minute
                lastSettingsWriteTime = settingsWriteTime
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one BlockInfo per block that applies to this user, whether or not it is active now,
    ''' and serializes them into browserString. A block is active when it is enabled and its
    ''' continuous window or a schedule window for today covers the current time. Its site lists are
    ''' included only if no break or remaining allowance holds them back.
    ''' </summary>
    Private Sub SetBrowserString()
        Try
            Dim listInfo As BlockListInfo = New BlockListInfo

            If currentSettings IsNot Nothing Then
                For Each blockEntry As KeyValuePair(Of String, Block) In currentSettings.Blocks
                    ' A block applies when its Users value is "all" or when its CustomUsers
                    ' contain the current Windows user name. Blocks for other users are left out
                    ' of the payload entirely.
                    If blockEntry.Value.Users = "all" Or blockEntry.Value.CustomUsers.Contains(Environment.UserName) Then
                        If blockEntry.Key <> "Frozen Turkey" Then
                            Dim info As BlockInfo = New BlockInfo

                            If blockEntry.Value.Enabled = "true" Then
                                Dim blocking As Boolean = False
                                Dim breakMinutes As String = "none"
                                Dim startTimeEnabled As DateTime
                                Dim endTimeEnabled As DateTime

                                ' A continuous block counts as active all day. Its window runs
                                ' from the parsed start, clamped to today's midnight, to the next
                                ' midnight, and both pomodoro timing and allowance counting use
                                ' that window.
                                If blockEntry.Value.Type = "continuous" Then
                                    blocking = True
                                    breakMinutes = blockEntry.Value.Break

                                    Dim startTimeSplit As String() = Tools.Split(blockEntry.Value.StartTime, {","})
                                    ' StartTime is stored as "year,month,day,hour,minute". A
                                    ' malformed value throws, which sends the whole payload to the
                                    ' fallback in the Catch.
                                    startTimeEnabled = New DateTime(Integer.Parse(startTimeSplit(0)), Integer.Parse(startTimeSplit(1)), Integer.Parse(startTimeSplit(2)), Integer.Parse(startTimeSplit(3)), Integer.Parse(startTimeSplit(4)), 0, 0)

                                    ' A start on an earlier day is moved to today's midnight. This
                                    ' restarts the pomodoro cycle and the allowance count every
                                    ' day.
                                    If startTimeEnabled < New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0) Then
                                        startTimeEnabled = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                                    End If

                                    endTimeEnabled = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                                    endTimeEnabled = endTimeEnabled.AddHours(24)
                                Else
                                    ' Schedule times are "weekday,hour,minute", and the weekday is
                                    ' compared with Now.DayOfWeek, where Sunday is 0. Only items
                                    ' for today are tested. When more than one covers the current
                                    ' time, the last one in the list supplies the break and the
                                    ' window.
                                    For Each scheduleItem As Schedule In blockEntry.Value.Schedule
                                        Dim startTimeSplit As String() = Tools.Split(scheduleItem.StartTime, {","})
                                        Dim endTimeSplit As String() = Tools.Split(scheduleItem.EndTime, {","})

                                        If Integer.Parse(startTimeSplit(0)) = Now.DayOfWeek Then
                                            ' The start always uses today's date, so a window for
                                            ' today cannot begin on a previous day.
                                            Dim startTime As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Integer.Parse(startTimeSplit(1)), Integer.Parse(startTimeSplit(2)), 0, 0)
                                            Dim endTime As DateTime = Nothing

                                            Dim endTimeHour As Integer = Integer.Parse(endTimeSplit(1))
                                            Dim endTimeMinute As Integer = Integer.Parse(endTimeSplit(2))

                                            ' An end of 00:00 means the window runs to the end of
                                            ' the day. Without this step, endTime would be today's
                                            ' midnight, and Now < endTime could never be true.
                                            If endTimeHour = 0 And endTimeMinute = 0 Then
                                                'Uninterrupted Day
                                                endTime = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                                                endTime = endTime.AddDays(1)
                                            Else
                                                endTime = New DateTime(Now.Year, Now.Month, Now.Day, Integer.Parse(endTimeSplit(1)), Integer.Parse(endTimeSplit(2)), 0, 0)
                                            End If

                                            ' Example: the item "1,9,0" to "1,17,0" on a Monday at
                                            ' 10:00 gives 9:00 <= 10:00 < 17:00, so the block is
                                            ' active with the window 9:00 to 17:00.
                                            If startTime <= Now And Now < endTime Then
                                                blocking = True
                                                breakMinutes = scheduleItem.Break
                                                startTimeEnabled = startTime
                                                endTimeEnabled = endTime
                                            End If
                                        End If

                                    Next
                                End If

                                If blocking Then
                                    ' When this is set, because the block is in a pomodoro break
                                    ' or still has allowance left, the block's lists are not added
                                    ' below.
                                    Dim blockingEnabled As Boolean = False
                                    'Check if break
                                    If breakMinutes <> "none" Then
                                        ' A value such as "25,5" is a pomodoro cycle of 25 minutes
                                        ' of work and 5 of break. Example: the window started at
                                        ' 9:00 and it is 9:52. Spent is 52, and 52 mod 30 is 22,
                                        ' so fraction is floor(73.3) = 73 and fractionBreak is
                                        ' floor(83.3) = 83. That gives "work" with 30-5-22 = 3
                                        ' minutes left. At 9:56, fraction is 86, so it is "break"
                                        ' with 4 minutes left.
                                        If breakMinutes.Contains(",") Then
                                            Dim thisMinute As Date = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0, 0)
                                            Dim minuteDay As Integer = Integer.Parse(Tools.Split(breakMinutes, {","})(0))
                                            Dim minuteBreak As Integer = Integer.Parse(Tools.Split(breakMinutes, {","})(1))
                                            Dim minuteTotal As Integer = minuteDay + minuteBreak
                                            ' DateDiff counts the minute boundaries crossed, and
                                            ' thisMinute has its seconds dropped, so the count is
                                            ' in whole minutes.
                                            Dim minutesSpent As Integer = CInt(DateDiff(DateInterval.Minute, startTimeEnabled, thisMinute))
                                            Dim fraction As Double = Math.Floor((minutesSpent Mod minuteTotal) / minuteTotal * 100)
                                            Dim fractionBreak As Double = Math.Floor(minuteDay / minuteTotal * 100)
                                            If fraction >= fractionBreak Then
                                                blockingEnabled = True
                                                info.PomodoroPeriodState = "break"
                                                info.PomodoroPeriodRemaining = (minuteTotal - Math.Floor(minutesSpent Mod minuteTotal)).ToString
                                            Else
                                                info.PomodoroPeriodState = "work"
                                                info.PomodoroPeriodRemaining = (minuteTotal - minuteBreak - Math.Floor(minutesSpent Mod minuteTotal)).ToString
                                            End If
                                        Else
                                            ' A plain number is a daily allowance in minutes,
                                            ' compared against seconds. Example: "15" gives 900
                                            ' seconds. With 600 seconds spent, the lists are
                                            ' withheld and 300 remain. Once 900 or more are spent,
                                            ' AllowanceRemaining is "0" and the lists are sent.
                                            Dim allowance As Integer = Integer.Parse(breakMinutes)
                                            ' The count covers only this block's active window, so
                                            ' a schedule window's allowance restarts with each
                                            ' window.
                                            Dim spent As Integer = GetSecondsSpentOn(blockEntry.Key, startTimeEnabled, endTimeEnabled)
                                            If spent < allowance * 60 Then
                                                blockingEnabled = True
                                                info.Allowance = (allowance * 60).ToString
                                                info.AllowanceRemaining = ((allowance * 60) - spent).ToString
                                            Else
                                                info.Allowance = (allowance * 60).ToString
                                                info.AllowanceRemaining = "0"
                                            End If
                                        End If
                                    End If

                                    If Not blockingEnabled Then
                                        ' Web and exception entries are copied as they are. Of the
                                        ' app entries, only "title:" ones reach the browser, with
                                        ' the prefix stripped, because the other kinds (file,
                                        ' folder, win10) concern programs outside the browser.
                                        info.BlockList.AddRange(blockEntry.Value.Web)
                                        info.ExceptionList.AddRange(blockEntry.Value.Exceptions)
                                        For Each app As String In blockEntry.Value.Apps
                                            If app.StartsWith("title:") Then
                                                info.TitleList.Add(app.Substring(app.IndexOf(":") + 1))
                                            End If
                                        Next
                                    End If

                                    ' Lock details are sent even while a break or allowance holds
                                    ' the lists back. A password is sent as Base64 of its UTF-8
                                    ' bytes, and randomText sends only the length.
                                    info.Lock = blockEntry.Value.Lock
                                    If blockEntry.Value.Lock = "password" Then
                                        info.Password = Base64Encode(blockEntry.Value.Password)
                                    ElseIf blockEntry.Value.Lock = "randomText" Then
                                        info.RandomTextLength = blockEntry.Value.RandomTextLength
                                    End If
                                End If
                            End If

                            ' Blocks that are disabled or inactive still get an entry, holding an
                            ' empty BlockInfo.
                            listInfo.Blocks.Add(blockEntry.Key, info)
                        End If
                    End If
                Next
                ' The JSON is joined by string concatenation. Each option value is placed between
                ' quotes exactly as stored, with only blockListInfo going through the serializer.
                ' If currentSettings is Nothing, browserString keeps its previous value.
                browserString = "{""version"": ""5"", ""blockListInfo"" : " & JsonConvert.SerializeObject(listInfo) & ", ""paused"": """ & currentSettings.Additional.Paused & """, ""statsEnabled"": """ & currentSettings.Options.StatsEnabled & """, ""statsEnabledIncognito"": """ & currentSettings.Options.StatsEnabledIncognito & """, ""statsStrict"": """ & currentSettings.Options.StatsStrict & """, ""blockEmbedded"": """ & currentSettings.Options.BlockEmbedded & """, ""blockCharity"": """ & currentSettings.Options.BlockCharity & """, ""blockInactive"": """ & currentSettings.Options.BlockInactive & """, ""forceAllowFile"": """ & currentSettings.Options.ForceAllowFile & """, ""isPro"": """ & currentSettings.Additional.ProStatus & """, ""ignoreIncognito"": """ & ignoreIncognito & """}"
            End If
        Catch ex As Exception
            ' Any exception while building the payload, such as an unparsable time or a missing
            ' Options object, replaces it with the default payload: an empty block list and every
            ' option "false".
            browserString = "{""version"": ""5"", ""paused"": ""false"", ""blockListInfo"": {}, ""statsStrict"": ""false"", ""statsEnabled"": ""false"", ""statsEnabledIncognito"": ""false"", ""blockEmbedded"": ""false"", ""blockCharity"": ""false"", ""blockInactive"": ""false"", ""forceAllowFile"": ""false"", ""isPro"": ""free"", ""ignoreIncognito"": """ & ignoreIncognito & """}"
        End Try
    End Sub

    Function Base64Encode(plainText As String) As String
        ' A Nothing password makes GetBytes throw, which sends SetBrowserString to its fallback
        ' payload.
        Dim plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(plainTextBytes)
    End Function

    ''' <summary>
    ''' Estimates the seconds the block's targets have been used between startTime and endTime,
    ''' working one stored minute (date value) at a time. Matching web rows are added, the strict
    ''' tables are added when StatsStrict is "true", time on overlapping exceptions is subtracted,
    ''' and then app and title rows are added. Each minute is capped at 60 seconds. Any error
    ''' returns 0.
    ''' </summary>
    Private Function GetSecondsSpentOn(blockId As String, startTime As DateTime, endTime As DateTime) As Integer
        Try
            ' The window bounds use the same Unix-second scale from local time as the stored date
            ' values, so they can be compared directly in SQL.
            Dim dateStringStart As String = startTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim dateStringEnd As String = endTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim userName As String = Environment.UserName
            Dim exceptionList As List(Of String) = New List(Of String)
            Dim dateSeconds As Dictionary(Of Double, Double) = New Dictionary(Of Double, Double)

            ' An exception counts only if it lies within a web entry or a web entry lies within
            ' it. Example: web "example.com" and exception "mail.example.com" match through the
            ' first regex, so time on mail.example.com is later subtracted.
            For Each web As String In currentSettings.Blocks(blockId).Web.Distinct.ToArray
                For Each exceptionEntry As String In currentSettings.Blocks(blockId).Exceptions.Distinct
                    If Regex.IsMatch(exceptionEntry, "^(.*\.)?" & EscapeRegex(web) & "(\/.*)?$") Or Regex.IsMatch(web, "^(.*\.)?" & EscapeRegex(exceptionEntry) & "(\/.*)?$") Then
                        exceptionList.Add(exceptionEntry)
                    End If
                Next
            Next

            Dim userSql As String = ""
            ' A block for all users counts every user's rows. Otherwise only the current Windows
            ' user's rows count. @user is still bound when the clause is absent.
            If Not currentSettings.Blocks(blockId).Users = "all" Then
                userSql = " AND user = @user"
            End If

            For Each web As String In currentSettings.Blocks(blockId).Web.Distinct
                Dim url As String = web.Replace("%", "\%").Replace("*", "%")
                Dim command As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (domain LIKE @url ESCAPE '\' OR domain LIKE '%.' || @url ESCAPE '\' OR domain LIKE @url || '/%' ESCAPE '\' OR domain LIKE '%.' || @url || '/%' ESCAPE '\') GROUP BY date", dbBrowser)
                command.Parameters.Add(New SQLiteParameter("@url", url))
                command.Parameters.Add(New SQLiteParameter("@user", userName))
                Dim reader As SQLiteDataReader = command.ExecuteReader
                While reader.Read
                    ' Rows from different patterns that share a date key add up. The cap stops a
                    ' minute from going over 60 seconds when several patterns match the same
                    ' traffic.
                    Dim dateKey As Double = Convert.ToDouble(reader("date"))
                    If dateSeconds.ContainsKey(dateKey) Then
                        dateSeconds(dateKey) += Convert.ToDouble(reader("SUM(seconds)"))
                    Else
                        dateSeconds(dateKey) = Convert.ToDouble(reader("SUM(seconds)"))
                    End If

                    If dateSeconds(dateKey) > 60 Then
                        dateSeconds(dateKey) = 60
                    End If
                End While
                reader.Close()
                command.Dispose()
            Next

            ' Strict-mode rows are added to the same per-minute totals and are capped the same
            ' way.
            If currentSettings.Options.StatsStrict = "true" Then
                For Each web As String In currentSettings.Blocks(blockId).Web.Distinct
                    Dim url As String = web.Replace("%", "\%").Replace("*", "%")
                    Dim command As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (domain LIKE @url OR domain LIKE '%.' || @url ESCAPE '\' OR domain LIKE @url || '/%' ESCAPE '\' OR domain LIKE '%.' || @url || '/%' ESCAPE '\') GROUP BY date", dbBrowser)
                    command.Parameters.Add(New SQLiteParameter("@url", url))
                    command.Parameters.Add(New SQLiteParameter("@user", userName))
                    Dim reader As SQLiteDataReader = command.ExecuteReader
                    While reader.Read
                        Dim dateKey As Double = Convert.ToDouble(reader("date"))
                        If dateSeconds.ContainsKey(dateKey) Then
                            dateSeconds(dateKey) += Convert.ToDouble(reader("SUM(seconds)"))
                        Else
                            dateSeconds(dateKey) = Convert.ToDouble(reader("SUM(seconds)"))
                        End If

                        If dateSeconds(dateKey) > 60 Then
                            dateSeconds(dateKey) = 60
                        End If
                    End While
                    reader.Close()
                    command.Dispose()
                Next
            End If

            ' Exception time is subtracted only from minutes already counted, and never goes below
            ' 0. A minute that appears only in exception rows adds nothing. Example: a minute
            ' capped at 60 with 30 exception seconds becomes 30.
            For Each exceptionEntry As String In exceptionList.Distinct
                Dim url As String = exceptionEntry.Replace("%", "\%").Replace("*", "%")
                Dim command As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (domain LIKE @url OR domain LIKE '%.' || @url ESCAPE '\' OR domain LIKE @url || '/%' ESCAPE '\' OR domain LIKE '%.' || @url || '/%' ESCAPE '\') GROUP BY date", dbBrowser)
                command.Parameters.Add(New SQLiteParameter("@url", url))
                command.Parameters.Add(New SQLiteParameter("@user", userName))
                Dim reader As SQLiteDataReader = command.ExecuteReader
                While reader.Read
                    Dim dateKey As Double = Convert.ToDouble(reader("date"))
                    If dateSeconds.ContainsKey(dateKey) Then
                        dateSeconds(dateKey) -= Convert.ToDouble(reader("SUM(seconds)"))
                        If dateSeconds(dateKey) < 0 Then
                            dateSeconds(dateKey) = 0
                        End If
                    End If
                End While
                reader.Close()
                command.Dispose()
            Next

            If currentSettings.Options.StatsStrict = "true" Then
                For Each exceptionEntry As String In exceptionList.Distinct
                    Dim url As String = exceptionEntry.Replace("%", "\%").Replace("*", "%")
                    Dim command As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (domain LIKE @url OR domain LIKE '%.' || @url ESCAPE '\' OR domain LIKE @url || '/%' ESCAPE '\' OR domain LIKE '%.' || @url || '/%' ESCAPE '\') GROUP BY date", dbBrowser)
                    command.Parameters.Add(New SQLiteParameter("@url", url))
                    command.Parameters.Add(New SQLiteParameter("@user", userName))
                    Dim reader As SQLiteDataReader = command.ExecuteReader
                    While reader.Read
                        Dim dateKey As Double = Convert.ToDouble(reader("date"))
                        If dateSeconds.ContainsKey(dateKey) Then
                            dateSeconds(dateKey) -= Convert.ToDouble(reader("SUM(seconds)"))
                            If dateSeconds(dateKey) < 0 Then
                                dateSeconds(dateKey) = 0
                            End If
                        End If
                    End While
                    reader.Close()
                    command.Dispose()
                Next
            End If

            ' App rows come from dbHelper. "file:" matches either the full lowercased path or the
            ' bare file name after the last "/". For example, "file:C:/Apps/Game.exe" matches
            ' "c:/apps/game.exe" or "game.exe". "win10:" matches names under windowsapps or
            ' systemapps folders, "folder:" is a path prefix, and "title:" is a LIKE pattern on
            ' window titles. Other prefixes are skipped.
            For Each app As String In currentSettings.Blocks(blockId).Apps.Distinct
                Dim url As String = app.Replace("%", "\%").Replace("*", "%")
                Dim qry As String = Nothing
                Dim fileName As String = Nothing
                Dim fileAlt As String = Nothing
                If url.StartsWith("file:") Then
                    fileName = url.Substring(5).ToLowerInvariant
                    fileAlt = fileName.Substring(fileName.LastIndexOf("/") + 1)
                    qry = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (file = @file OR file = @fileAlt) GROUP BY date"
                ElseIf url.StartsWith("win10:") Then
                    fileName = url.Substring(6).ToLowerInvariant
                    qry = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (file LIKE '%/windowsapps/%' || @file OR file LIKE '%/systemapps/%' || @file) GROUP BY date"
                ElseIf url.StartsWith("folder:") Then
                    fileName = url.Substring(7).ToLowerInvariant
                    qry = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND file LIKE @file || '%' ESCAPE '\' GROUP BY date"
                ElseIf url.StartsWith("title:") Then
                    fileName = url.Substring(6).ToLowerInvariant
                    qry = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND title LIKE @file ESCAPE '\' GROUP BY date"
                End If
                If qry IsNot Nothing Then
                    Dim command As SQLiteCommand = New SQLiteCommand(qry, dbHelper)
                    command.Parameters.Add(New SQLiteParameter("@file", fileName))
                    ' @fileAlt is Nothing for every kind except "file:", and only the file: query
                    ' refers to it.
                    command.Parameters.Add(New SQLiteParameter("@fileAlt", fileAlt))
                    command.Parameters.Add(New SQLiteParameter("@user", userName))
                    Dim reader As SQLiteDataReader = command.ExecuteReader
                    While reader.Read
                        Dim dateKey As Double = Convert.ToDouble(reader("date"))
                        If dateSeconds.ContainsKey(dateKey) Then
                            dateSeconds(dateKey) += Convert.ToDouble(reader("SUM(seconds)"))
                        Else
                            dateSeconds(dateKey) = Convert.ToDouble(reader("SUM(seconds)"))
                        End If

                        If dateSeconds(dateKey) > 60 Then
                            dateSeconds(dateKey) = 60
                        End If
                    End While
                    reader.Close()
                    command.Dispose()
                End If
            Next

            ' Strict app and title tables use the same prefixes and matching as above, and their
            ' minutes are added with the same cap.
            If currentSettings.Options.StatsStrict = "true" Then
                For Each app As String In currentSettings.Blocks(blockId).Apps.Distinct
                    Dim url As String = app.Replace("%", "\%").Replace("*", "%")
                    Dim qry As String = Nothing
                    Dim fileName As String = Nothing
                    Dim fileAlt As String = Nothing
                    If url.StartsWith("file:") Then
                        fileName = url.Substring(5).ToLowerInvariant
                        fileAlt = fileName.Substring(fileName.LastIndexOf("/") + 1)
                        qry = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (file = @file OR file = @fileAlt) GROUP BY date"
                    ElseIf url.StartsWith("win10:") Then
                        fileName = url.Substring(6).ToLowerInvariant
                        qry = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND (file LIKE '%/windowsapps/%' || @file OR file LIKE '%/systemapps/%' || @file) GROUP BY date"
                    ElseIf url.StartsWith("folder:") Then
                        fileName = url.Substring(7).ToLowerInvariant
                        qry = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND file LIKE @file || '%' ESCAPE '\' GROUP BY date"
                    ElseIf url.StartsWith("title:") Then
                        fileName = url.Substring(6).ToLowerInvariant
                        qry = "SELECT date, SUM(seconds) FROM statsTitleStrict WHERE (date >= " & dateStringStart & " AND date < " & dateStringEnd & ")" & userSql & " AND title LIKE @file ESCAPE '\' GROUP BY date"
                    End If
                    If qry IsNot Nothing Then
                        Dim command As SQLiteCommand = New SQLiteCommand(qry, dbHelper)
                        command.Parameters.Add(New SQLiteParameter("@file", fileName))
                        command.Parameters.Add(New SQLiteParameter("@fileAlt", fileAlt))
                        command.Parameters.Add(New SQLiteParameter("@user", userName))
                        Dim reader As SQLiteDataReader = command.ExecuteReader
                        While reader.Read
                            Dim dateKey As Double = Convert.ToDouble(reader("date"))
                            If dateSeconds.ContainsKey(dateKey) Then
                                dateSeconds(dateKey) += Convert.ToDouble(reader("SUM(seconds)"))
                            Else
                                dateSeconds(dateKey) = Convert.ToDouble(reader("SUM(seconds)"))
                            End If

                            If dateSeconds(dateKey) > 60 Then
                                dateSeconds(dateKey) = 60
                            End If
                        End While
                        reader.Close()
                        command.Dispose()
                    End If
                Next
            End If

            ' The capped seconds of all minutes are summed and converted to an integer, which
            ' SetBrowserString compares with the allowance.
            Return CInt(dateSeconds.Sum(Function(entry As KeyValuePair(Of Double, Double)) entry.Value))
        Catch ex As Exception
            WriteError(ex)
            ' On failure the result is 0, so an allowance block is treated as having its full
            ' allowance left.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Uses native-messaging framing: a 4-byte little-endian length, then the UTF-8 bytes. The
    ''' length counts bytes, not characters. Example: a 300-byte message is preceded by 0x2C, 0x01,
    ''' 0x00, 0x00. It is called from Main once and afterwards from the timer thread.
    ''' </summary>
    Private Sub SendDataToBrowser()
        Try
            Dim encodedMessage As Byte() = Encoding.UTF8.GetBytes(browserString)

            ' The standard output stream is fetched again on every call and is not closed, so
            ' later messages continue on the same pipe.
            Dim stdout As Stream = Console.OpenStandardOutput
            stdout.WriteByte(CByte(((encodedMessage.Length >> (8 * 0)) And &HFF)))
            stdout.WriteByte(CByte(((encodedMessage.Length >> (8 * 1)) And &HFF)))
            stdout.WriteByte(CByte(((encodedMessage.Length >> (8 * 2)) And &HFF)))
            stdout.WriteByte(CByte(((encodedMessage.Length >> (8 * 3)) And &HFF)))
            stdout.Write(encodedMessage, 0, encodedMessage.Length)
            stdout.Flush()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Private Sub WriteStatsToDatabase()
        Try
            If currentSettings IsNot Nothing Then
                ' The dictionaries are copied and then cleared under Main's lock, so messages that
                ' arrive afterwards start a fresh batch for the next flush.
                Dim blockedCopy As Dictionary(Of String, List(Of String))
                Dim statsCopy As Dictionary(Of String, Integer)
                Dim statsCopyTitle As Dictionary(Of String, Integer)
                Dim statsCopyStrict As Dictionary(Of String, Integer)
                Dim statsCopyTitleStrict As Dictionary(Of String, Integer)
                SyncLock blocked
                    blockedCopy = New Dictionary(Of String, List(Of String))(blocked)
                    statsCopy = New Dictionary(Of String, Integer)(stats)
                    statsCopyTitle = New Dictionary(Of String, Integer)(statsTitle)
                    statsCopyStrict = New Dictionary(Of String, Integer)(statsStrict)
                    statsCopyTitleStrict = New Dictionary(Of String, Integer)(statsTitleStrict)

                    blocked.Clear()
                    stats.Clear()
                    statsTitle.Clear()
                    statsStrict.Clear()
                    statsTitleStrict.Clear()
                End SyncLock

                ' Tallies are stored against the start of the previous minute. Example: a flush at
                ' 10:15:05 uses 10:15:00 minus 60 seconds, which is 10:14:00, the minute in which
                ' they were collected. Block events keep their own timestamps.
                Dim thisMinute As Date = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                Dim dateString As String = (thisMinute.Subtract(New DateTime(1970, 1, 1)).TotalSeconds - 60).ToString("F0")
                Dim userName As String = Environment.UserName

                For Each kv As KeyValuePair(Of String, List(Of String)) In blockedCopy
                    For Each time As String In kv.Value
                        ' With INSERT OR IGNORE, a row that breaks a table constraint is skipped
                        ' rather than ending the whole flush.
                        Dim cmd As SQLiteCommand = New SQLiteCommand("INSERT OR IGNORE INTO statsBlocked (date, domain, user) values (@date, @domain, @user)", dbBrowser)
                        cmd.Parameters.Add(New SQLiteParameter("@date", time))
                        ' Keys still carry the "\\" placeholder from parsing, and it is turned
                        ' back into "@" before storage.
                        cmd.Parameters.Add(New SQLiteParameter("@domain", kv.Key.Replace("\\", "@")))
                        cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                        cmd.ExecuteNonQuery()
                    Next
                Next

                For Each kv As KeyValuePair(Of String, Integer) In statsCopy
                    ' First the row is ensured to exist with 0 seconds, and then the batch is
                    ' added to it. If a settings change causes a second flush in the same minute,
                    ' both batches accumulate rather than the second replacing the first.
                    Dim cmd As SQLiteCommand = New SQLiteCommand("INSERT OR IGNORE INTO stats (date, domain, seconds, user) values (@date, @domain, @seconds, @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@domain", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()

                    cmd = New SQLiteCommand("UPDATE stats SET seconds = seconds + @seconds WHERE (date = @date AND domain = @domain AND user = @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", kv.Value))
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@domain", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()
                Next

                For Each kv As KeyValuePair(Of String, Integer) In statsCopyTitle
                    ' Title tallies are upserted the same way, into statsTitle in dbBrowser.
                    Dim cmd As SQLiteCommand = New SQLiteCommand("INSERT OR IGNORE INTO statsTitle (date, title, seconds, user) values (@date, @title, @seconds, @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@title", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()

                    cmd = New SQLiteCommand("UPDATE statsTitle SET seconds = seconds + @seconds WHERE (date = @date AND title = @title AND user = @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", kv.Value))
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@title", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()
                Next

                For Each kv As KeyValuePair(Of String, Integer) In statsCopyStrict
                    ' Strict domain tallies are upserted the same way, into statsStrict.
                    Dim cmd As SQLiteCommand = New SQLiteCommand("INSERT OR IGNORE INTO statsStrict (date, domain, seconds, user) values (@date, @domain, @seconds, @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@domain", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()

                    cmd = New SQLiteCommand("UPDATE statsStrict SET seconds = seconds + @seconds WHERE (date = @date AND domain = @domain AND user = @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", kv.Value))
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@domain", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()
                Next

                For Each kv As KeyValuePair(Of String, Integer) In statsCopyTitleStrict
                    ' Strict title tallies are upserted the same way, into statsTitleStrict.
                    Dim cmd As SQLiteCommand = New SQLiteCommand("INSERT OR IGNORE INTO statsTitleStrict (date, title, seconds, user) values (@date, @title, @seconds, @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@title", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", 0))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()

                    cmd = New SQLiteCommand("UPDATE statsTitleStrict SET seconds = seconds + @seconds WHERE (date = @date AND title = @title AND user = @user)", dbBrowser)
                    cmd.Parameters.Add(New SQLiteParameter("@seconds", kv.Value))
                    cmd.Parameters.Add(New SQLiteParameter("@date", dateString))
                    cmd.Parameters.Add(New SQLiteParameter("@title", kv.Key.Replace("\\", "@")))
                    cmd.Parameters.Add(New SQLiteParameter("@user", userName))
                    cmd.ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one native-messaging frame. The length prefix is decoded by BitConverter in the
    ''' machine's byte order. When input is closed, Read returns 0 bytes, so the fresh length array
    ''' stays zero and the result is an empty string.
    ''' </summary>
    Private Function Read() As String
        Try
            Dim stdin As Stream = Console.OpenStandardInput()
            Dim length As Integer = 0
            Dim lengthBytes(3) As Byte
            stdin.Read(lengthBytes, 0, 4)
            length = BitConverter.ToInt32(lengthBytes, 0)

            ' Exactly length bytes are read, so the next message stays in the pipe, and they are
            ' decoded as UTF-8. Messages of 2048 or more are read and come back as "error". That
            ' value is non-empty and matches no command, so Main ignores it. A length below zero
            ' makes the array declaration throw, which also returns "error".
            Dim buffer(length - 1) As Byte
            Dim count As Integer = 0
            ' Pipes can return fewer bytes than asked for, so reading repeats until the whole
            ' message has arrived. If the stream ends early, only the bytes received so far are
            ' decoded.
            While count < length
                Dim got As Integer = stdin.Read(buffer, count, length - count)
                If got = 0 Then Exit While
                count += got
            End While
            If length < 2048 Then
                Return Encoding.UTF8.GetString(buffer, 0, count)
            Else
                Return "error"
            End If
        Catch ex As Exception
            WriteError(ex)
            Return "error"
        End Try
    End Function

    ''' <summary>
    ''' Appends the exception to logs\error.log under the shared ZenriDex data folder, creating the
    ''' folder on first use. Once the file is over 1,000,000 bytes, the next entry overwrites it
    ''' rather than appending, which keeps the log bounded. Failures while logging are swallowed, so
    ''' logging can never throw back into a caller's Catch.
    ''' </summary>
    Private Sub WriteError(e As Exception)
        Try
            Dim logFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\logs"
            Dim logPath As String = logFolder & "\error.log"
            Dim pleaseAppend As Boolean = True
            If Directory.Exists(logFolder) Then
                If File.Exists(logPath) Then
                    Dim info As FileInfo = New FileInfo(logPath)
                    If info.Length > 1000000 Then
                        pleaseAppend = False
                    End If
                End If
                Using writer As StreamWriter = New StreamWriter(logPath, pleaseAppend)
                    writer.WriteLine("CTMsgHostFirefox [" & Now & "]" & vbCrLf & e.ToString)
                End Using
            Else
                Directory.CreateDirectory(logFolder)
                Using writer As StreamWriter = New StreamWriter(logPath, pleaseAppend)
                    writer.WriteLine("CTMsgHostFirefox [" & Now & "]" & vbCrLf & e.ToString)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetLMRegistryKey(keyPath As String) As Microsoft.Win32.RegistryKey
        ' On a 64-bit system the 64-bit registry view is opened even from a 32-bit process, so
        ' policy keys are read from the same place Firefox reads them. OpenSubKey returns Nothing
        ' for a missing key, and SetIncognito checks for that.
        Dim localKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32))
        If Not String.IsNullOrEmpty(keyPath) Then
            Return localKey.OpenSubKey(keyPath)
        Else
            Return localKey
        End If
    End Function

    Private Function GetCURegistryKey(keyPath As String) As Microsoft.Win32.RegistryKey
        ' Same view selection as GetLMRegistryKey, applied to the current user's hive. An empty
        ' path returns the hive's root key.
        Dim curKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32))
        If Not String.IsNullOrEmpty(keyPath) Then
            Return curKey.OpenSubKey(keyPath)
        Else
            Return curKey
        End If
    End Function

    ''' <summary>
    ''' Quotes one argument by the usual Windows command-line rules. Backslashes directly before a
    ''' quote are doubled and the quote is escaped, and trailing backslashes are doubled before the
    ''' closing quote. Other backslashes are kept as they are. Example: say "hi"\ becomes "say
    ''' \"hi\"\\", and C:\x becomes "C:\x".
    ''' </summary>
    Private Function QuoteArgument(value As String) As String
        Dim sb As StringBuilder = New StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                ' A run of n backslashes before a quote becomes 2n+1, so the program receiving it
                ' reads n literal backslashes and then a literal quote.
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString
    End Function

    Private Function EscapeRegex(input As String) As String
        ' Backslash is replaced first so that the escapes added afterwards are not doubled. "."
        ' comes before "*" so that the ".*" produced for the wildcard keeps its dot unescaped.
        ' Example: "*.example.com" becomes ".*\.example\.com".
        Return input.Replace("\", "\\").Replace(".", "\.").Replace("*", ".*").Replace("[", "\[").Replace("^", "\^").Replace("$", "\$").Replace("|", "\|").Replace("?", "\?").Replace("+", "\+").Replace("(", "\(").Replace(")", "\)").Replace("{", "\{").Replace("#", "\#")
    End Function

End Module
