' Measures how much tracked time, and how many usage sessions, fall on a block's websites and apps
' within a time window; it also saves settings and opens the main window from the tray. Both
' measuring functions read per-date rows from dbBrowser (web tables) and dbHelper (app and title
' tables). They fold those rows into a dictionary keyed by date, capped at 60 seconds per key,
' with time on exception domains taken back out. GetSecondsSpentOn adds up the buckets, while
' GetSessionsFor walks them in date order to count runs of activity. Both read the shared settings
' object that WriteSettingsToDatabase persists, and the tray handlers all go through OpenWindow.
Imports Microsoft.Data.Sqlite
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Partial Public Class ZenriDex
    Inherits Form

    ''' <summary>
    ''' Returns whole seconds of tracked use for the block between startTime (inclusive) and endTime
    ''' (exclusive). Any exception thrown inside is swallowed, so a failed query, or a blockId
    ''' missing from settings.Blocks, yields 0 or whatever had been set before the failure.
    ''' </summary>
    Private Function GetSecondsSpentOn(blockId As String, users As String, startTime As DateTime, endTime As DateTime) As Integer
        Dim secondsSpent As Integer = 0

        Try

            ' Window bounds become epoch seconds rounded to whole numbers with no time-zone
            ' conversion: midnight on 2 January 1970 becomes "86400". They are spliced straight
            ' into every query below.
            Dim startUnix = (startTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endUnix = (endTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")

            ' Single quotes are doubled so the name can sit inside a SQL string literal.
            Dim userName = Environment.UserName.Replace("'", "''")
            Dim userString = ""
            ' Passing "all" drops the user filter, so rows for every user count. Any other value
            ' restricts rows to the current Windows account.
            If users <> "all" Then
                userString = " AND user = '" & userName & "'"
            End If

            ' A "Frozen Turkey" block, with or without a comma suffix, counts all app time in the
            ' window. That time is a raw sum, without the per-date cap or any web or app matching.
            If blockId = "Frozen Turkey" OrElse blockId.StartsWith("Frozen Turkey,") Then
                ' If no rows match, SUM returns NULL, which comes back as DBNull. Its text is
                ' empty, so TryParse fails and leaves secondsSpent at 0.
                Integer.TryParse(New SqliteCommand("SELECT SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString, dbHelper).ExecuteScalar().ToString(), secondsSpent)
            Else
                ' webVisits maps each date key to the seconds counted for it. webVisitsStrict
                ' collects the same from the strict tables and is only merged in when StatsStrict
                ' is on.
                Dim exceptions As New List(Of String)
                Dim webVisits As New Dictionary(Of Double, Double)
                Dim webVisitsStrict As New Dictionary(Of Double, Double)

                ' An exception is kept when it contains a wildcard, or when it and a block domain
                ' are the same host or a subdomain of each other. For example, with the domain
                ' example.com, the exception news.example.com is kept but other.org is not. One
                ' exception can be added once per matching domain, so later loops use Distinct.
                For Each domain In settings.Blocks(blockId).Web.Distinct().ToArray()
                    For Each exceptionItem In settings.Blocks(blockId).Exceptions.Distinct()
                        If exceptionItem.Contains("*") Then
                            exceptions.Add(exceptionItem)
                        ElseIf Regex.IsMatch(exceptionItem, "^(.*\.)?" & EscapeRegex(domain) & "(\/.*)?$") Or Regex.IsMatch(domain, "^(.*\.)?" & EscapeRegex(exceptionItem) & "(\/.*)?$") Then
                            exceptions.Add(exceptionItem)
                        End If
                    Next
                Next

                For Each item In settings.Blocks(blockId).Web.Distinct
                    ' A literal % is escaped for the ESCAPE '\' clause, the user wildcard *
                    ' becomes SQL %, and quotes are doubled for the literal.
                    Dim domain = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim stats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (domain LIKE '" & domain & "' ESCAPE '\' OR domain LIKE '%." & domain & "' ESCAPE '\' OR domain LIKE '" & domain & "/%' ESCAPE '\' OR domain LIKE '%." & domain & "/%' ESCAPE '\' OR domain LIKE '" & domain & "?%' ESCAPE '\' OR domain LIKE '%." & domain & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                    While stats.Read()
                        Dim dateKey = Convert.ToDouble(stats("date"))
                        If webVisits.ContainsKey(dateKey) Then
                            webVisits(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                        Else
                            webVisits(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                        End If

                        ' A date key is treated as at most one minute, so overlapping rows cannot
                        ' overstate it. For example, 45 s on one domain plus 30 s on another for
                        ' the same key gives 60, not 75.
                        If webVisits(dateKey) > 60 Then
                            webVisits(dateKey) = 60
                        End If
                    End While
                    stats.Close()
                Next

                ' Exception time is subtracted after the cap and only from keys that already
                ' exist, floored at 0. Continuing the example, a 30 s exception turns 60 into 30.
                For Each item In exceptions.Distinct
                    Dim domain = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim exceptedStats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (domain LIKE '" & domain & "' ESCAPE '\' OR domain LIKE '%." & domain & "' ESCAPE '\' OR domain LIKE '" & domain & "/%' ESCAPE '\' OR domain LIKE '%." & domain & "/%' ESCAPE '\' OR domain LIKE '" & domain & "?%' ESCAPE '\' OR domain LIKE '%." & domain & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                    While exceptedStats.Read()
                        Dim dateKey = Convert.ToDouble(exceptedStats("date"))
                        If webVisits.ContainsKey(dateKey) Then
                            webVisits(dateKey) -= Convert.ToDouble(exceptedStats("SUM(seconds)"))
                            If webVisits(dateKey) < 0 Then
                                webVisits(dateKey) = 0
                            End If
                        End If
                    End While
                    exceptedStats.Close()
                Next

                ' App rules are added after exceptions are subtracted, so exceptions never reduce
                ' app or title time. Entries without a recognised prefix leave sql as Nothing and
                ' are skipped.
                For Each item In settings.Blocks(blockId).Apps.Distinct
                    Dim app = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim sql As String = Nothing
                    ' file: matches either the full lowercased path or the bare file name after
                    ' the last "/". With no "/", LastIndexOf gives -1, so the whole string is
                    ' used.
                    If app.StartsWith("file:") Then
                        Dim file = app.Substring(5).ToLowerInvariant
                        Dim fileWithoutPath = file.Substring(file.LastIndexOf("/") + 1)
                        sql = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (file = '" & file & "' OR file = '" & fileWithoutPath & "') GROUP BY date"
                    ElseIf app.StartsWith("win10:") Then
                        Dim win10App = app.Substring(6).ToLowerInvariant
                        sql = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (file LIKE '%/windowsapps/%" & win10App & "' OR file LIKE '%/systemapps/%" & win10App & "') GROUP BY date"
                    ElseIf app.StartsWith("folder:") Then
                        Dim folder = app.Substring(7).ToLowerInvariant
                        sql = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                    ElseIf app.StartsWith("title:") Then
                        Dim title = app.Substring(6).ToLowerInvariant
                        sql = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND title LIKE '" & title & "' ESCAPE '\' GROUP BY date"
                    End If

                    If sql IsNot Nothing Then
                        Dim stats As SqliteDataReader = New SqliteCommand(sql, dbHelper).ExecuteReader()
                        While stats.Read()
                            Dim dateKey = Convert.ToDouble(stats("date"))
                            If webVisits.ContainsKey(dateKey) Then
                                webVisits(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                            Else
                                webVisits(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                            End If

                            If webVisits(dateKey) > 60 Then
                                webVisits(dateKey) = 60
                            End If
                        End While
                        stats.Close()
                    End If
                Next

                ' Strict mode gathers the same measures from the statsStrict, statsAppStrict and
                ' statsTitleStrict tables into a separate dictionary. These values are neither
                ' capped nor floored while being collected.
                If settings.Options.StatsStrict = "true" Then
                    For Each item In settings.Blocks(blockId).Web.Distinct
                        Dim domain = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim stats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (domain LIKE '" & domain & "' ESCAPE '\' OR domain LIKE '%." & domain & "' ESCAPE '\' OR domain LIKE '" & domain & "/%' ESCAPE '\' OR domain LIKE '%." & domain & "/%' ESCAPE '\' OR domain LIKE '" & domain & "?%' ESCAPE '\' OR domain LIKE '%." & domain & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                        While stats.Read()
                            Dim dateKey = Convert.ToDouble(stats("date"))
                            If webVisitsStrict.ContainsKey(dateKey) Then
                                webVisitsStrict(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                            Else
                                webVisitsStrict(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                            End If
                        End While
                        stats.Close()
                    Next

                    For Each item In exceptions.Distinct
                        Dim domain = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim exceptedStats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (domain LIKE '" & domain & "' ESCAPE '\' OR domain LIKE '%." & domain & "' ESCAPE '\' OR domain LIKE '" & domain & "/%' ESCAPE '\' OR domain LIKE '%." & domain & "/%' ESCAPE '\' OR domain LIKE '" & domain & "?%' ESCAPE '\' OR domain LIKE '%." & domain & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                        While exceptedStats.Read()
                            Dim dateKey = Convert.ToDouble(exceptedStats("date"))
                            ' Here exceptions can push a strict value below zero. The merge step
                            ' below then lowers the combined key by that amount before clamping.
                            If webVisitsStrict.ContainsKey(dateKey) Then
                                webVisitsStrict(dateKey) -= Convert.ToDouble(exceptedStats("SUM(seconds)"))
                            End If
                        End While
                        exceptedStats.Close()
                    Next

                    For Each item In settings.Blocks(blockId).Apps.Distinct
                        Dim app = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim sql As String = Nothing
                        If app.StartsWith("file:") Then
                            Dim file = app.Substring(5).ToLowerInvariant
                            Dim fileWithoutPath = file.Substring(file.LastIndexOf("/") + 1)
                            sql = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (file = '" & file & "' OR file = '" & fileWithoutPath & "') GROUP BY date"
                        ElseIf app.StartsWith("win10:") Then
                            Dim win10App = app.Substring(6).ToLowerInvariant
                            sql = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (file LIKE '%/windowsapps/%" & win10App & "' OR file LIKE '%/systemapps/%" & win10App & "') GROUP BY date"
                        ElseIf app.StartsWith("folder:") Then
                            Dim folder = app.Substring(7).ToLowerInvariant
                            sql = "SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                        ElseIf app.StartsWith("title:") Then
                            Dim title = app.Substring(6).ToLowerInvariant
                            sql = "SELECT date, SUM(seconds) FROM statsTitleStrict WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND title LIKE '" & title & "' ESCAPE '\' GROUP BY date"
                        End If

                        If sql IsNot Nothing Then
                            Dim stats As SqliteDataReader = New SqliteCommand(sql, dbHelper).ExecuteReader()
                            While stats.Read()
                                Dim dateKey = Convert.ToDouble(stats("date"))
                                If webVisitsStrict.ContainsKey(dateKey) Then
                                    webVisitsStrict(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                                Else
                                    webVisitsStrict(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                                End If
                            End While
                            stats.Close()
                        End If
                    Next

                    ' Strict totals are added onto the regular ones for the same date key, and the
                    ' result is clamped to 0 through 60. For example, regular 40 plus strict 35
                    ' gives 60, and regular 10 plus strict -25 gives 0.
                    For Each entry In webVisitsStrict
                        If webVisits.ContainsKey(entry.Key) Then
                            webVisits(entry.Key) += entry.Value
                        Else
                            webVisits(entry.Key) = entry.Value
                        End If

                        If webVisits(entry.Key) > 60 Then
                            webVisits(entry.Key) = 60
                        ElseIf webVisits(entry.Key) < 0 Then
                            webVisits(entry.Key) = 0
                        End If
                    Next
                End If

                ' CInt rounds the Double total to the nearest integer, with ties going to the even
                ' number.
                secondsSpent = CInt(webVisits.Sum(Function(entry) entry.Value))
            End If

        Catch ex As Exception
        End Try

        Return secondsSpent
    End Function
    ''' <summary>
    ''' Counts completed runs of activity in the window, splitting a run at gaps of more than a
    ''' minute and, when maxSessionDurationInMinutes is above 0, at that many active date keys. A
    ''' run still in progress at the current time is not counted. Exceptions are swallowed and give
    ''' 0.
    ''' </summary>
    Private Function GetSessionsFor(blockId As String, startTime As DateTime, endTime As DateTime, maxSessionDurationInMinutes As Integer) As Integer
        Dim sessionCount As Integer = 0

        Try
            Dim secondsSpent As New Dictionary(Of Double, Double)
            Dim exceptions As New List(Of String)
            Dim startUnix = (startTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endUnix = (endTime - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            ' Current local time, converted the same way as the bounds, is used to decide whether
            ' the last active key is still ongoing.
            Dim nowUnix As Double = Convert.ToDouble((Now() - New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0"))

            Dim userName = Environment.UserName.Replace("'", "''")
            Dim userString = ""
            ' Unlike GetSecondsSpentOn, the user filter comes from the block's own Users setting
            ' rather than a parameter.
            If settings.Blocks(blockId).Users <> "all" Then
                userString = " AND user = '" & userName & "'"
            End If

            ' For Frozen Turkey blocks, all app time is grouped per date key and capped at 60 so
            ' it can be walked minute by minute below.
            If blockId = "Frozen Turkey" OrElse blockId.StartsWith("Frozen Turkey,") Then
                Dim stats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " GROUP BY date", dbHelper).ExecuteReader()
                While stats.Read()
                    Dim dateKey = Convert.ToDouble(stats("date"))
                    If secondsSpent.ContainsKey(dateKey) Then
                        secondsSpent(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                    Else
                        secondsSpent(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                    End If

                    If secondsSpent(dateKey) > 60 Then
                        secondsSpent(dateKey) = 60
                    End If
                End While
                stats.Close()
            Else
                ' Web, exception and app gathering mirror GetSecondsSpentOn, but strict tables are
                ' never consulted here.
                For Each domain In settings.Blocks(blockId).Web.Distinct().ToArray()
                    For Each exceptionItem In settings.Blocks(blockId).Exceptions.Distinct()
                        If exceptionItem.Contains("*") Then
                            exceptions.Add(exceptionItem)
                        ElseIf Regex.IsMatch(exceptionItem, "^(.*\.)?" & EscapeRegex(domain) & "(\/.*)?$") OrElse Regex.IsMatch(domain, "^(.*\.)?" & EscapeRegex(exceptionItem) & "(\/.*)?$") Then
                            exceptions.Add(exceptionItem)
                        End If
                    Next
                Next

                For Each item In settings.Blocks(blockId).Web.Distinct
                    Dim domain = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim stats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (domain LIKE '" & domain & "' ESCAPE '\' OR domain LIKE '%." & domain & "' ESCAPE '\' OR domain LIKE '" & domain & "/%' ESCAPE '\' OR domain LIKE '%." & domain & "/%' ESCAPE '\' OR domain LIKE '" & domain & "?%' ESCAPE '\' OR domain LIKE '%." & domain & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                    While stats.Read()
                        Dim dateKey = Convert.ToDouble(stats("date"))
                        If secondsSpent.ContainsKey(dateKey) Then
                            secondsSpent(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                        Else
                            secondsSpent(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                        End If

                        If secondsSpent(dateKey) > 60 Then
                            secondsSpent(dateKey) = 60
                        End If
                    End While
                    stats.Close()
                Next

                For Each item In exceptions.Distinct
                    Dim domain = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim exceptedStats As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (domain LIKE '" & domain & "' ESCAPE '\' OR domain LIKE '%." & domain & "' ESCAPE '\' OR domain LIKE '" & domain & "/%' ESCAPE '\' OR domain LIKE '%." & domain & "/%' ESCAPE '\' OR domain LIKE '" & domain & "?%' ESCAPE '\' OR domain LIKE '%." & domain & "?%' ESCAPE '\') GROUP BY date", dbBrowser).ExecuteReader()
                    While exceptedStats.Read()
                        Dim dateKey = Convert.ToDouble(exceptedStats("date"))
                        If secondsSpent.ContainsKey(dateKey) Then
                            secondsSpent(dateKey) -= Convert.ToDouble(exceptedStats("SUM(seconds)"))
                            If secondsSpent(dateKey) < 0 Then
                                secondsSpent(dateKey) = 0
                            End If
                        End If
                    End While
                    exceptedStats.Close()
                Next

                ' App and title rules use the same prefixes and tables as the non-strict pass in
                ' GetSecondsSpentOn.
                For Each item In settings.Blocks(blockId).Apps.Distinct
                    Dim app = item.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim sql As String = Nothing
                    If app.StartsWith("file:") Then
                        Dim file = app.Substring(5).ToLowerInvariant
                        Dim fileWithoutPath = file.Substring(file.LastIndexOf("/") + 1)
                        sql = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (file = '" & file & "' OR file = '" & fileWithoutPath & "') GROUP BY date"
                    ElseIf app.StartsWith("win10:") Then
                        Dim win10App = app.Substring(6).ToLowerInvariant
                        sql = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND (file LIKE '%/windowsapps/%" & win10App & "' OR file LIKE '%/systemapps/%" & win10App & "') GROUP BY date"
                    ElseIf app.StartsWith("folder:") Then
                        Dim folder = app.Substring(7).ToLowerInvariant
                        sql = "SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND file LIKE '" & folder & "%' ESCAPE '\' GROUP BY date"
                    ElseIf app.StartsWith("title:") Then
                        Dim title = app.Substring(6).ToLowerInvariant
                        sql = "SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " & startUnix & " AND date < " & endUnix & ")" & userString & " AND title LIKE '" & title & "' ESCAPE '\' GROUP BY date"
                    End If

                    If sql IsNot Nothing Then
                        Dim stats As SqliteDataReader = New SqliteCommand(sql, dbHelper).ExecuteReader()
                        While stats.Read()
                            Dim dateKey = Convert.ToDouble(stats("date"))
                            If secondsSpent.ContainsKey(dateKey) Then
                                secondsSpent(dateKey) += Convert.ToDouble(stats("SUM(seconds)"))
                            Else
                                secondsSpent(dateKey) = Convert.ToDouble(stats("SUM(seconds)"))
                            End If

                            If secondsSpent(dateKey) > 60 Then
                                secondsSpent(dateKey) = 60
                            End If
                        End While
                        stats.Close()
                    End If
                Next
            End If

            Dim sessions = 0
            Dim counted = False
            Dim sessionDuration = 0
            ' Keys are sorted ascending because session detection compares each key with the next
            ' one.
            Dim sortedEntries = secondsSpent.OrderBy(Function(x) x.Key).ToList()
            For index = 0 To sortedEntries.Count - 1
                Dim time = sortedEntries(index).Key
                ' A key whose time is 0, for example one fully cancelled by an exception, ends the
                ' current run.
                If sortedEntries(index).Value > 0 Then
                    If Not counted Then
                        counted = True
                        sessions += 1
                        sessionDuration = 1
                    Else
                        sessionDuration += 1
                    End If

                    ' Reaching the cap ends the run, so the next active key opens a new session.
                    ' With a cap of 2, three consecutive active minutes count as two sessions.
                    If maxSessionDurationInMinutes > 0 AndAlso sessionDuration >= maxSessionDurationInMinutes Then
                        counted = False
                    End If
                Else
                    counted = False
                End If

                If index < sortedEntries.Count - 1 Then
                    ' Worked example: active keys at 0, 60, 120 and 300. The 180-second jump after
                    ' 120 closes the first session, and key 300 opens a second one.
                    If sortedEntries(index + 1).Key - time > 60 Then
                        ' There's been a gap of longer than 1 minute between current minute and the next recorded time. So this cannot be a continuous session
                        counted = False
                    End If
                ElseIf nowUnix - time > 90 Then
                    ' Last date item: with 30 seconds of wiggle time, if the difference here is more than a minute and a half, the current time is outside of this session
                    counted = False
                End If

                ' Resetting here makes the next active key start its duration at 1.
                If Not counted Then
                    sessionDuration = 0
                End If
            Next

            ' If current session is counted, it does not actually count as having completed a session yet until an uncounted entry is found. Otherwise, it will display N+1 sessions for every ongoing session
            If counted Then
                If sessions > 0 Then
                    sessions -= 1
                End If
            End If

            sessionCount = sessions

        Catch ex As Exception
        End Try

        Return sessionCount
    End Function

    Public Sub WriteSettingsToDatabase()
        Try
            ' The write is committed only after ExecuteNonQuery succeeds. If it throws, the
            ' transaction is disposed without Commit and the stored settings stay as they were.
            Using transaction = dbApp.BeginTransaction()
                Using cmd As New SqliteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @settings)", dbApp, transaction)
                    cmd.Parameters.AddWithValue("@settings", ObfuscateString(JsonConvert.SerializeObject(settings), 17))
                    cmd.ExecuteNonQuery()
                End Using
                transaction.Commit()
            End Using
        Catch ex As Exception
            ' Failures are logged and then shown to the user in a message box, rather than being
            ' passed back to the caller.
            WriteError(ex)
            MsgBox("Your settings could not be saved. Try closing and reopening the ZenriDex Blocker window.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error Saving Settings")
        End Try
    End Sub

    ''' <summary>
    ''' A right click enables the tray menu. A left click permits the window to show and opens it.
    ''' </summary>
    Private Sub SysTray_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tray.MouseClick
        If e.Button = MouseButtons.Right Then
            ' Right click on icon, display menu
            trayMenu.Enabled = True
        ElseIf e.Button = MouseButtons.Left Then
            ' Left click on icon, open
            appAllowedToShow = True
            ' Visible is read before the window is shown, so the web view refreshes only when the
            ' window was hidden.
            OpenWindow(Not Visible)
        End If
    End Sub

    Private Sub TrayAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles trayAbout.Click
        ShowInfo()
    End Sub

    ''' <summary>
    ''' Same path as a left click on the tray icon.
    ''' </summary>
    Private Sub TrayOpen_Click(sender As Object, e As EventArgs) Handles trayOpen.Click
        appAllowedToShow = True
        OpenWindow(Not Visible)
    End Sub

    ''' <summary>
    ''' Brings the main form to the front, first hiding the status form unless the user has dragged
    ''' it somewhere. The refresh argument controls whether the web view reloads.
    ''' </summary>
    Public Sub OpenWindow(refresh As Boolean)
        appOpening = True
        ' Besides hiding the status form, this stops and disposes statusFormTimer.
        If Not statusFormDragged Then
            statusForm.Hide()
            statusFormDisplayed = False
            statusFormTimer.Stop()
            statusFormTimer.Dispose()
        End If

        ShowInTaskbar = True

        ' The maximized state is reapplied only when shouldReopenAppMaximized is set. Otherwise
        ' the form keeps its current WindowState.
        If shouldReopenAppMaximized Then
            WindowState = FormWindowState.Maximized
        End If

        ' MyBase.Show calls the Form implementation directly, and Activate then gives the window
        ' focus.
        MyBase.Show()
        Activate()

        If refresh Then
            web.Refresh()
        End If
    End Sub

End Class
