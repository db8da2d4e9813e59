Partial Public Class ZenriDex
    Inherits Form

    ''' <summary>
    ''' Builds every series for the chart named by chartId and returns them as one JSON array
    ''' string. startDateIn and endDateIn are Unix seconds. Each series holds one [milliseconds,
    ''' value] point per day, and the queries fill in the days that have data. An unknown chartId
    ''' returns an empty array. An exception part-way through drops the series not yet added but
    ''' keeps those already built.
    ''' </summary>
    Public Function SendStats(chartId As String, chartOptions As String, chartUsers As String, startDateIn As Double, endDateIn As Double)
        ' The palette is indexed by rank in the top lists, so index 0 goes to the largest item. It
        ' has exactly ten entries, matching the largest LIMIT used below. The fixed series pick
        ' set slots: 3 and 9 for the blocked-time series, and 0 and 6 for the website and app
        ' counts.
        Dim chartColors As String() = {"#EF4444", "#EAB308", "#65A30D", "#3b82f6", "#8b5cf6", "#ec4899", "#bf3636", "#bb8f06", "#50820a", "#2f68c4"}
        ' Two neutral greys for the catch-all and "no blocks" series. Element 0 is the bar fill
        ' and element 1 is the series colour, drawn as a one-pixel outline where LineWidth is set.
        Dim greyColors As String() = {"rgba(235, 235, 235, 1.0)", "rgba(212, 212, 216, 1.0)"}
        ' The alpha is zero, so hovering a bar adds no visible highlight colour.
        Dim chartHighlightColor = "rgba(0, 0, 0, 0.0)"
        ' The dark greys apply when the theme is "dark", or when it is "system" and lastTheme is
        ' "dark". Any other value keeps the light greys.
        If settings.Options.Theme = "dark" OrElse (settings.Options.Theme = "system" AndAlso lastTheme = "dark") Then
            greyColors = {"rgba(52, 52, 56, 1.0)", "rgba(66, 66, 71, 1.0)"}
        End If
        ' Series are appended in query order, and that order is kept in the serialized JSON array.
        Dim chartSeries As New List(Of Series)
        ' The UTC DateTime is built only so the local UTC offset in force at that instant can be
        ' looked up on the next line.
        Dim startDate As Date = New DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc).AddSeconds(startDateIn)
        ' Adding the local offset turns the instant into local wall-clock seconds counted as if
        ' they were UTC. This puts day grid points, stored dates and strftime's UTC days on one
        ' scale. Example at UTC+2: local midnight is 1641600000 - 7200, and adding 7200 gives
        ' 1641600000, an exact multiple of 86400. The offset is looked up separately for the end
        ' date, so each end of the range gets the offset in force on its own day.
        Dim startDateInLocal As Double = startDateIn + TimeZoneInfo.Local.GetUtcOffset(startDate).TotalSeconds
        Dim endDate As Date = New DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc).AddSeconds(endDateIn)
        Dim endDateInLocal As Double = endDateIn + TimeZoneInfo.Local.GetUtcOffset(endDate).TotalSeconds
        ' "F0" gives a whole number with no decimal point, so the value can be placed directly
        ' into the SQL text as a numeric literal. The end bound is inclusive in every query below.
        Dim startString As String = startDateInLocal.ToString("F0")
        Dim endString As String = endDateInLocal.ToString("F0")

        ' A failure in any case other than blocked time ends all work. The Catch below is empty,
        ' so the JSON still holds whatever series were added before the failure.
        Try
            Select Case chartId
                ' Three series come from the same statsBlockedTime table, split by the break
                ' column: 0, 1 and 3. Each has its own Try, so a failure in one still lets the
                ' other two be added.
                Case "web-app-blocked-time"

                    Try
                        Dim seriesBlockNoBreak As New Series
                        ' This lays down a zero point for every day from start to end before any
                        ' query runs, so days without rows still show as zero-height bars.
                        ' Example: start S and end S + 6*86400 give 7 points. If end is less than
                        ' start, the loop adds nothing, every later FindIndex returns -1, and the
                        ' series stays empty.
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesBlockNoBreak.Data.Add({i * 1000, 0})
                        Next
                        ' Rows are grouped by the UTC calendar day of date. Because dates share
                        ' the shifted scale, that day is the same one the truncation below
                        ' computes. The bare date column comes from one row of the group in
                        ' SQLite, and the truncation below maps any row of that day to the same
                        ' day start, so which row is chosen does not matter.
                        Dim readerBlockNoBreak As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsBlockedTime WHERE (date >= " & startString & " AND date <= " & endString & ") AND break = 0 GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                        Do While readerBlockNoBreak.Read
                            Dim chartDate As Double = Convert.ToDouble(readerBlockNoBreak("date"))
                            ' Removing the remainder snaps the timestamp to the start of its day.
                            ' Example: 1641645000 Mod 86400 = 45000, giving 1641600000, which can
                            ' match a grid point built from a day-aligned startDateInLocal.
                            chartDate = chartDate - (chartDate Mod 86400)
                            ' The match uses exact floating-point equality. Both sides are
                            ' whole-second multiples of 86400 times 1000, so a match happens only
                            ' when startDateInLocal lies on a day boundary. Any group whose day
                            ' falls outside the grid gets -1 and is skipped.
                            Dim index As Integer = seriesBlockNoBreak.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                ' The whole point is replaced rather than only its value.
                                ' SUM(seconds) is turned into minutes rounded to two places, for
                                ' example 5430 seconds gives 90.5.
                                seriesBlockNoBreak.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerBlockNoBreak("fsum")) / 60, 2)}
                            End If
                        Loop
                        ' The label and colour set here are what the chart shows in its legend for
                        ' this series.
                        seriesBlockNoBreak.Label = "blocked with no breaks"
                        seriesBlockNoBreak.Color = chartColors(3)
                        seriesBlockNoBreak.Bars.FillColor = chartColors(3)
                        seriesBlockNoBreak.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesBlockNoBreak)
                    Catch ex As Exception
                    End Try

                    Try
                        Dim seriesBlockBreak As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesBlockBreak.Data.Add({i * 1000, 0})
                        Next
                        ' This uses the same query and snapping as the no-break series, but only
                        ' rows with break = 1 are summed.
                        Dim readerBlockBreak As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsBlockedTime WHERE (date >= " & startString & " AND date <= " & endString & ") AND break = 1 GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                        Do While readerBlockBreak.Read
                            Dim chartDate As Double = Convert.ToDouble(readerBlockBreak("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesBlockBreak.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesBlockBreak.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerBlockBreak("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesBlockBreak.Label = "blocked with breaks"
                        ' Slot 9 is the darker shade of slot 3, which sets the two blocked-time
                        ' series apart.
                        seriesBlockBreak.Color = chartColors(9)
                        seriesBlockBreak.Bars.FillColor = chartColors(9)
                        seriesBlockBreak.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesBlockBreak)
                    Catch ex As Exception
                    End Try

                    Try
                        Dim seriesNoBlock As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesNoBlock.Data.Add({i * 1000, 0})
                        Next
                        ' Rows with break = 3 feed the "no blocks" series. Only the values 0, 1
                        ' and 3 are charted here, so rows with any other break value never appear.
                        Dim readerNoBlock As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsBlockedTime WHERE (date >= " & startString & " AND date <= " & endString & ") AND break = 3 GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                        Do While readerNoBlock.Read
                            Dim chartDate As Double = Convert.ToDouble(readerNoBlock("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesNoBlock.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesNoBlock.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerNoBlock("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesNoBlock.Label = "no blocks"
                        seriesNoBlock.Color = greyColors(1)
                        seriesNoBlock.Bars.FillColor = greyColors(0)
                        ' A one-pixel border is drawn in greyColors(1) around the
                        ' greyColors(0) fill, outlining the grey bars.
                        seriesNoBlock.Bars.LineWidth = 1
                        seriesNoBlock.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesNoBlock)
                    Catch ex As Exception
                    End Try

                ' Both series run the same row count per day against the statsBlocked table. The
                ' website series reads dbBrowser and the app series reads dbHelper. There is no
                ' inner Try, so a failure in the first query also skips the second series.
                Case "web-app-blocked"

                    Dim seriesWebsitesBlocked As New Series
                    For i As Double = startDateInLocal To endDateInLocal Step 86400
                        seriesWebsitesBlocked.Data.Add({i * 1000, 0})
                    Next
                    ' The column has no alias, so the reader looks up the literal name "COUNT(*)".
                    ' The count is used as is, with no division by 60.
                    Dim readerWebsitesBlocked As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, COUNT(*) FROM statsBlocked WHERE (date >= " & startString & " AND date <= " & endString & ") GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader
                    Do While readerWebsitesBlocked.Read
                        Dim chartDate As Double = Convert.ToDouble(readerWebsitesBlocked("date"))
                        chartDate = chartDate - (chartDate Mod 86400)
                        Dim index As Integer = seriesWebsitesBlocked.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                        If index >= 0 Then
                            seriesWebsitesBlocked.Data(index) = {chartDate * 1000, Convert.ToDouble(readerWebsitesBlocked("COUNT(*)"))}
                        End If
                    Loop
                    seriesWebsitesBlocked.Label = "websites blocked"
                    seriesWebsitesBlocked.Color = chartColors(0)
                    seriesWebsitesBlocked.Bars.FillColor = chartColors(0)
                    seriesWebsitesBlocked.HighlightColor = chartHighlightColor
                    chartSeries.Add(seriesWebsitesBlocked)

                    Dim seriesAppsBlocked As New Series
                    For i As Double = startDateInLocal To endDateInLocal Step 86400
                        seriesAppsBlocked.Data.Add({i * 1000, 0})
                    Next
                    ' Only the connection differs from the website query above. The count for each
                    ' day therefore comes from the dbHelper copy of statsBlocked.
                    Dim readerAppsBlocked As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, COUNT(*) FROM statsBlocked WHERE (date >= " & startString & " AND date <= " & endString & ") GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                    Do While readerAppsBlocked.Read
                        Dim chartDate As Double = Convert.ToDouble(readerAppsBlocked("date"))
                        chartDate = chartDate - (chartDate Mod 86400)
                        Dim index As Integer = seriesAppsBlocked.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                        If index >= 0 Then
                            seriesAppsBlocked.Data(index) = {chartDate * 1000, Convert.ToDouble(readerAppsBlocked("COUNT(*)"))}
                        End If
                    Loop
                    seriesAppsBlocked.Label = "apps blocked"
                    seriesAppsBlocked.Color = chartColors(6)
                    seriesAppsBlocked.Bars.FillColor = chartColors(6)
                    seriesAppsBlocked.HighlightColor = chartHighlightColor
                    chartSeries.Add(seriesAppsBlocked)

                ' First the five domains with the most total seconds in range are picked. Each
                ' then gets its own per-day series, and one more series sums every other domain.
                Case "web-top5"

                    Dim chartOptionsFilter As String = ""
                    Dim chartUsersFilter = ""
                    ' "all" means no user restriction. Otherwise rows must match the user exactly,
                    ' with single quotes doubled so the name stays inside the SQL string literal.
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If
                    If chartOptions <> "all" Then
                        ' chartOptions is used as a key into settings.Blocks. Only Web entries
                        ' with no '*' and no '/' are kept, so wildcard and path rules never narrow
                        ' the ranking. An unknown key throws, which ends the method through the
                        ' outer Catch.
                        Dim options As List(Of String) = New List(Of String)(From entry As String In settings.Blocks(chartOptions).Web Where Not entry.Contains("*") AndAlso Not entry.Contains("/") Select entry.Replace("'", "''"))
                        ' The whole joined list is lowercased. If no entries survive, the clause
                        ' becomes IN (''), and only rows whose host part is empty can match.
                        chartOptionsFilter = " AND fdomain IN ('" & String.Join("','", options).ToLower & "')"
                    End If

                    Dim topList As List(Of String) = New List(Of String)
                    ' The SUBSTR expression keeps the text before the first '/'. With no '/',
                    ' INSTR gives 0, NULLIF turns it into NULL, and IFNULL falls back to LENGTH+1.
                    ' Starting at position 0 returns one character fewer than the length. So
                    ' "example.com/a" gives SUBSTR(x,0,12) = "example.com", and "example.com"
                    ' gives SUBSTR(x,0,12) = the full 11 characters. SQLite lets WHERE refer to
                    ' the fdomain alias, which is what the options filter relies on.
                    Dim topListReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) as fdomain FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & chartOptionsFilter & " GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 5", dbBrowser).ExecuteReader
                    Do While topListReader.Read
                        topList.Add(topListReader("fdomain").ToString)
                    Loop

                    ' Each selected domain is queried again for its daily totals, with only the
                    ' user filter applied. The domain was already chosen within the options
                    ' filter.
                    For Each website As String In topList
                        Dim seriesWebsite As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesWebsite.Data.Add({i * 1000, 0})
                        Next
                        ' The same host-part expression is compared with the selected name, so
                        ' every path under that host adds to one bar per day.
                        Dim readerWebsite As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader
                        Do While readerWebsite.Read
                            Dim chartDate As Double = Convert.ToDouble(readerWebsite("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesWebsite.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesWebsite.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerWebsite("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesWebsite.Label = website
                        ' The rank in the list chooses the colour. GROUP BY yields distinct names,
                        ' so IndexOf returns this item's own position, at most 4 here.
                        seriesWebsite.Color = chartColors(topList.IndexOf(website))
                        seriesWebsite.Bars.FillColor = chartColors(topList.IndexOf(website))
                        seriesWebsite.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesWebsite)
                    Next

                    Dim seriesWebOther As New Series
                    For i As Double = startDateInLocal To endDateInLocal Step 86400
                        seriesWebOther.Data.Add({i * 1000, 0})
                    Next
                    ' The catch-all sums every host not in the top list, applying the user filter
                    ' but not the options filter. It therefore also counts domains outside the
                    ' chosen block. With an empty top list the clause is NOT IN (''), which counts
                    ' every non-empty host.
                    Dim readerWebOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader
                    Do While readerWebOther.Read
                        Dim chartDate As Double = Convert.ToDouble(readerWebOther("date"))
                        chartDate = chartDate - (chartDate Mod 86400)
                        Dim index As Integer = seriesWebOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                        If index >= 0 Then
                            seriesWebOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerWebOther("fsum")) / 60, 2)}
                        End If
                    Loop
                    seriesWebOther.Label = "all other websites"
                    seriesWebOther.Color = greyColors(1)
                    seriesWebOther.Bars.FillColor = greyColors(0)
                    seriesWebOther.HighlightColor = chartHighlightColor
                    ' The catch-all uses the grey pair with an outline, the same as the "no
                    ' blocks" series.
                    seriesWebOther.Bars.LineWidth = 1
                    chartSeries.Add(seriesWebOther)

                ' Identical to the top-five case except for LIMIT 10. Ranks 0 to 9 then use the
                ' full palette.
                Case "web-top10"

                    Dim chartOptionsFilter As String = ""
                    Dim chartUsersFilter = ""
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If
                    If chartOptions <> "all" Then
                        Dim options As List(Of String) = New List(Of String)(From entry As String In settings.Blocks(chartOptions).Web Where Not entry.Contains("*") AndAlso Not entry.Contains("/") Select entry.Replace("'", "''"))
                        chartOptionsFilter = " AND fdomain IN ('" & String.Join("','", options).ToLower & "')"
                    End If

                    Dim topList As List(Of String) = New List(Of String)
                    ' Ranking by SUM(seconds) over the whole range means a site with one long day
                    ' can outrank a site used a little every day.
                    Dim topListReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) as fdomain FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & chartOptionsFilter & " GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 10", dbBrowser).ExecuteReader
                    Do While topListReader.Read
                        topList.Add(topListReader("fdomain").ToString)
                    Loop

                    For Each website As String In topList
                        Dim seriesWebsite As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesWebsite.Data.Add({i * 1000, 0})
                        Next
                        Dim readerWebsite As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader
                        Do While readerWebsite.Read
                            Dim chartDate As Double = Convert.ToDouble(readerWebsite("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesWebsite.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesWebsite.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerWebsite("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesWebsite.Label = website
                        seriesWebsite.Color = chartColors(topList.IndexOf(website))
                        seriesWebsite.Bars.FillColor = chartColors(topList.IndexOf(website))
                        seriesWebsite.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesWebsite)
                    Next

                    Dim seriesWebOther As New Series
                    For i As Double = startDateInLocal To endDateInLocal Step 86400
                        seriesWebOther.Data.Add({i * 1000, 0})
                    Next
                    ' The catch-all is built the same way as for the top five, but it excludes up
                    ' to ten names.
                    Dim readerWebOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader
                    Do While readerWebOther.Read
                        Dim chartDate As Double = Convert.ToDouble(readerWebOther("date"))
                        chartDate = chartDate - (chartDate Mod 86400)
                        Dim index As Integer = seriesWebOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                        If index >= 0 Then
                            seriesWebOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerWebOther("fsum")) / 60, 2)}
                        End If
                    Loop
                    seriesWebOther.Label = "all other websites"
                    seriesWebOther.Color = greyColors(1)
                    seriesWebOther.Bars.FillColor = greyColors(0)
                    seriesWebOther.HighlightColor = chartHighlightColor
                    seriesWebOther.Bars.LineWidth = 1
                    chartSeries.Add(seriesWebOther)

                ' The search text in chartOptions picks up to ten matching domains, each charted
                ' by day, plus one catch-all series.
                Case "web-search-domain"

                    Dim chartUsersFilter = ""
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    ' With no search text, a single zero series with an empty label is returned.
                    ' The chart then still gets one day grid to draw.
                    If chartOptions Is Nothing OrElse chartOptions = "" Then
                        Dim zeroSeries As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            zeroSeries.Data.Add({i * 1000, 0})
                        Next
                        zeroSeries.Label = ""
                        chartSeries.Add(zeroSeries)
                    Else

                        Dim topList As List(Of String) = New List(Of String)
                        Dim topListCommand As SQLite.SQLiteCommand = Nothing
                        If chartOptions.ToLower.StartsWith("file://") Then
                            topListCommand = New SQLite.SQLiteCommand("SELECT domain as fdomain FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND fdomain LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 10", dbBrowser)
                        Else
                            ' The search is wrapped in '%' on both sides, so it matches anywhere
                            ' in the host. SQLite's default LIKE ignores ASCII letter case.
                            topListCommand = New SQLite.SQLiteCommand("SELECT SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) as fdomain FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND fdomain LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 10", dbBrowser)
                        End If

                        Dim topListReader As SQLite.SQLiteDataReader = topListCommand.ExecuteReader
                        Do While topListReader.Read
                            topList.Add(topListReader("fdomain").ToString)
                        Loop

                        For Each website As String In topList
                            Dim seriesWebsite As New Series
                            For i As Double = startDateInLocal To endDateInLocal Step 86400
                                seriesWebsite.Data.Add({i * 1000, 0})
                            Next

                            Dim readerWebsiteCommand As SQLite.SQLiteCommand
                            ' Like the top list above, this check ignores case. It chooses between
                            ' full-domain matching and host-part matching for each item's daily
                            ' totals.
                            If chartOptions.ToLower.StartsWith("file://") Then
                                readerWebsiteCommand = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND domain = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser)
                            Else
                                readerWebsiteCommand = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser)
                            End If
                            Dim readerWebsiteRows As SQLite.SQLiteDataReader = readerWebsiteCommand.ExecuteReader
                            Do While readerWebsiteRows.Read
                                Dim chartDate As Double = Convert.ToDouble(readerWebsiteRows("date"))
                                chartDate = chartDate - (chartDate Mod 86400)
                                Dim index As Integer = seriesWebsite.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                                If index >= 0 Then
                                    seriesWebsite.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerWebsiteRows("fsum")) / 60, 2)}
                                End If
                            Loop
                            seriesWebsite.Label = website
                            seriesWebsite.Color = chartColors(topList.IndexOf(website))
                            seriesWebsite.Bars.FillColor = chartColors(topList.IndexOf(website))
                            seriesWebsite.HighlightColor = chartHighlightColor
                            chartSeries.Add(seriesWebsite)
                        Next

                        Dim seriesWebOther As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesWebOther.Data.Add({i * 1000, 0})
                        Next
                        ' The catch-all compares names in the form the top list picked them:
                        ' whole domains for a file:// search, host parts otherwise.
                        Dim readerWebOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND " & If(chartOptions.ToLower.StartsWith("file://"), "domain", "SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1))") & " NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader
                        Do While readerWebOther.Read
                            Dim chartDate As Double = Convert.ToDouble(readerWebOther("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesWebOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesWebOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerWebOther("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesWebOther.Label = "all other websites"
                        seriesWebOther.Color = greyColors(1)
                        seriesWebOther.Bars.FillColor = greyColors(0)
                        seriesWebOther.HighlightColor = chartHighlightColor
                        seriesWebOther.Bars.LineWidth = 1
                        chartSeries.Add(seriesWebOther)

                    End If

                ' Ranks apps by total seconds and keeps the top five by file name alone. It then
                ' builds one daily series per app plus a catch-all, all from statsApp on dbHelper.
                Case "app-top5"

                    Dim chartOptionsFilter As String = ""
                    Dim chartUsersFilter = ""
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If
                    If chartOptions <> "all" Then
                        ' Only "file:" and "win10:" entries are used, cut down to the text after
                        ' the last '/'. For example "file:C:/Apps/tool.exe" gives "tool.exe". An
                        ' entry with no '/' gives LastIndexOf -1, so the whole entry, prefix
                        ' included, is kept.
                        Dim options As List(Of String) = New List(Of String)(From entry As String In settings.Blocks(chartOptions).Apps Where entry.StartsWith("file:") OrElse entry.StartsWith("win10:") Select entry.Substring(entry.LastIndexOf("/") + 1).Replace("'", "''"))
                        chartOptionsFilter = " AND ffile IN ('" & String.Join("','", options).ToLower & "')"
                    End If

                    Dim topList As List(Of String) = New List(Of String)
                    ' The nested REPLACE/RTRIM keeps the last path segment. REPLACE(file,'/','')
                    ' lists every non-slash character. RTRIM strips those from the right until it
                    ' reaches the last '/'. The outer REPLACE then removes that prefix. For
                    ' "C:/Apps/tool.exe" the prefix is "C:/Apps/" and "tool.exe" remains. With no
                    ' '/', RTRIM leaves an empty string and SQLite returns the file unchanged.
                    Dim topListReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') AS ffile FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & chartOptionsFilter & " GROUP BY ffile ORDER BY SUM(seconds) DESC LIMIT 5", dbHelper).ExecuteReader
                    Do While topListReader.Read
                        topList.Add(topListReader("ffile").ToString)
                    Loop

                    For Each app As String In topList
                        Dim seriesApp As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesApp.Data.Add({i * 1000, 0})
                        Next
                        ' Daily totals are matched on the same last-segment expression. Apps with
                        ' the same file name in different folders therefore add to one series.
                        Dim readerAppCommand As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') = '" & app.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper)
                        Dim readerApp As SQLite.SQLiteDataReader = readerAppCommand.ExecuteReader
                        Do While readerApp.Read
                            Dim chartDate As Double = Convert.ToDouble(readerApp("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesApp.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesApp.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerApp("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesApp.Label = app
                        ' Colour comes from the rank, at most index 4 in this case because of
                        ' LIMIT 5.
                        seriesApp.Color = chartColors(topList.IndexOf(app))
                        seriesApp.Bars.FillColor = chartColors(topList.IndexOf(app))
                        seriesApp.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesApp)
                    Next

                    Dim seriesAppOther As New Series
                    For i As Double = startDateInLocal To endDateInLocal Step 86400
                        seriesAppOther.Data.Add({i * 1000, 0})
                    Next
                    ' The catch-all sums every file name outside the top list, applying the user
                    ' filter but not the block filter.
                    Dim readerAppOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                    Do While readerAppOther.Read
                        Dim chartDate As Double = Convert.ToDouble(readerAppOther("date"))
                        chartDate = chartDate - (chartDate Mod 86400)
                        Dim index As Integer = seriesAppOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                        If index >= 0 Then
                            seriesAppOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerAppOther("fsum")) / 60, 2)}
                        End If
                    Loop
                    seriesAppOther.Label = "all other apps"
                    seriesAppOther.Color = greyColors(1)
                    seriesAppOther.Bars.FillColor = greyColors(0)
                    seriesAppOther.HighlightColor = chartHighlightColor
                    seriesAppOther.Bars.LineWidth = 1
                    chartSeries.Add(seriesAppOther)

                ' This works the same way as the top-five app case but keeps ten names, using all
                ' ten palette colours.
                Case "app-top10"

                    Dim chartOptionsFilter As String = ""
                    Dim chartUsersFilter = ""
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If
                    If chartOptions <> "all" Then
                        Dim options As List(Of String) = New List(Of String)(From entry As String In settings.Blocks(chartOptions).Apps Where entry.StartsWith("file:") OrElse entry.StartsWith("win10:") Select entry.Substring(entry.LastIndexOf("/") + 1).Replace("'", "''"))
                        chartOptionsFilter = " AND ffile IN ('" & String.Join("','", options).ToLower & "')"
                    End If

                    Dim topList As List(Of String) = New List(Of String)
                    ' The only change from the top-five query is the LIMIT 10.
                    Dim topListReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') AS ffile FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & chartOptionsFilter & " GROUP BY ffile ORDER BY SUM(seconds) DESC LIMIT 10", dbHelper).ExecuteReader
                    Do While topListReader.Read
                        topList.Add(topListReader("ffile").ToString)
                    Loop

                    For Each app As String In topList
                        Dim seriesApp As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesApp.Data.Add({i * 1000, 0})
                        Next
                        Dim readerAppCommand As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') = '" & app.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper)
                        Dim readerApp As SQLite.SQLiteDataReader = readerAppCommand.ExecuteReader
                        Do While readerApp.Read
                            Dim chartDate As Double = Convert.ToDouble(readerApp("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesApp.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesApp.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerApp("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesApp.Label = app
                        seriesApp.Color = chartColors(topList.IndexOf(app))
                        seriesApp.Bars.FillColor = chartColors(topList.IndexOf(app))
                        seriesApp.HighlightColor = chartHighlightColor
                        chartSeries.Add(seriesApp)
                    Next

                    Dim seriesAppOther As New Series
                    For i As Double = startDateInLocal To endDateInLocal Step 86400
                        seriesAppOther.Data.Add({i * 1000, 0})
                    Next
                    ' The catch-all excludes up to ten file names, compared on the same
                    ' last-segment expression.
                    Dim readerAppOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                    Do While readerAppOther.Read
                        Dim chartDate As Double = Convert.ToDouble(readerAppOther("date"))
                        chartDate = chartDate - (chartDate Mod 86400)
                        Dim index As Integer = seriesAppOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                        If index >= 0 Then
                            seriesAppOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerAppOther("fsum")) / 60, 2)}
                        End If
                    Loop
                    seriesAppOther.Label = "all other apps"
                    seriesAppOther.Color = greyColors(1)
                    seriesAppOther.Bars.FillColor = greyColors(0)
                    seriesAppOther.HighlightColor = chartHighlightColor
                    seriesAppOther.Bars.LineWidth = 1
                    chartSeries.Add(seriesAppOther)

                ' Charts up to ten apps whose file name contains the search text, plus one
                ' catch-all. An empty search returns a single unlabelled zero series.
                Case "app-search-name"

                    Dim chartUsersFilter = ""
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If
                    If chartOptions Is Nothing OrElse chartOptions = "" Then
                        Dim zeroSeries As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            zeroSeries.Data.Add({i * 1000, 0})
                        Next
                        zeroSeries.Label = ""
                        chartSeries.Add(zeroSeries)
                    Else

                        Dim topList As List(Of String) = New List(Of String)
                        ' The LIKE runs against the ffile alias, so only the file name, not its
                        ' folder, is searched.
                        Dim topListReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') AS ffile FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND ffile LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY ffile ORDER BY SUM(seconds) DESC LIMIT 10", dbHelper).ExecuteReader
                        Do While topListReader.Read
                            topList.Add(topListReader("ffile").ToString)
                        Loop

                        For Each app As String In topList
                            Dim seriesApp As New Series
                            For i As Double = startDateInLocal To endDateInLocal Step 86400
                                seriesApp.Data.Add({i * 1000, 0})
                            Next
                            Dim readerAppCommand As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') = '" & app.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper)
                            Dim readerApp As SQLite.SQLiteDataReader = readerAppCommand.ExecuteReader
                            Do While readerApp.Read
                                Dim chartDate As Double = Convert.ToDouble(readerApp("date"))
                                chartDate = chartDate - (chartDate Mod 86400)
                                Dim index As Integer = seriesApp.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                                If index >= 0 Then
                                    seriesApp.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerApp("fsum")) / 60, 2)}
                                End If
                            Loop
                            seriesApp.Label = app
                            ' At most ten names come back, so the rank index always falls inside
                            ' the ten-colour palette.
                            seriesApp.Color = chartColors(topList.IndexOf(app))
                            seriesApp.Bars.FillColor = chartColors(topList.IndexOf(app))
                            seriesApp.HighlightColor = chartHighlightColor
                            chartSeries.Add(seriesApp)
                        Next

                        Dim seriesAppOther As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesAppOther.Data.Add({i * 1000, 0})
                        Next
                        ' Every app file name outside the matched set goes into the catch-all,
                        ' including those that matched the search but fell outside the top ten.
                        Dim readerAppOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                        Do While readerAppOther.Read
                            Dim chartDate As Double = Convert.ToDouble(readerAppOther("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesAppOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesAppOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerAppOther("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesAppOther.Label = "all other apps"
                        seriesAppOther.Color = greyColors(1)
                        seriesAppOther.Bars.FillColor = greyColors(0)
                        seriesAppOther.HighlightColor = chartHighlightColor
                        seriesAppOther.Bars.LineWidth = 1
                        chartSeries.Add(seriesAppOther)

                    End If

                ' Charts up to ten window titles from statsTitle containing the search text, plus
                ' one catch-all. Each distinct full title is its own item.
                Case "app-search-title"

                    Dim chartUsersFilter = ""
                    If chartUsers <> "all" Then
                        chartUsersFilter = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If
                    If chartOptions Is Nothing OrElse chartOptions = "" Then
                        Dim zeroSeries As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            zeroSeries.Data.Add({i * 1000, 0})
                        Next
                        zeroSeries.Label = ""
                        chartSeries.Add(zeroSeries)
                    Else

                        Dim topList As List(Of String) = New List(Of String)
                        ' Titles are grouped and later compared by exact text. Titles that differ
                        ' only in case or spacing are separate items.
                        Dim topListReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT title FROM statsTitle WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND title LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY title ORDER BY SUM(seconds) DESC LIMIT 10", dbHelper).ExecuteReader
                        Do While topListReader.Read
                            topList.Add(topListReader("title").ToString)
                        Loop

                        For Each title As String In topList
                            Dim seriesTitle As New Series
                            For i As Double = startDateInLocal To endDateInLocal Step 86400
                                seriesTitle.Data.Add({i * 1000, 0})
                            Next
                            ' Daily totals for one title use an exact string comparison, with
                            ' single quotes doubled.
                            Dim readerTitleCommand As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsTitle WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND title = '" & title.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper)
                            Dim readerTitle As SQLite.SQLiteDataReader = readerTitleCommand.ExecuteReader
                            Do While readerTitle.Read
                                Dim chartDate As Double = Convert.ToDouble(readerTitle("date"))
                                chartDate = chartDate - (chartDate Mod 86400)
                                Dim index As Integer = seriesTitle.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                                If index >= 0 Then
                                    seriesTitle.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerTitle("fsum")) / 60, 2)}
                                End If
                            Loop
                            seriesTitle.Label = title
                            seriesTitle.Color = chartColors(topList.IndexOf(title))
                            seriesTitle.Bars.FillColor = chartColors(topList.IndexOf(title))
                            seriesTitle.HighlightColor = chartHighlightColor
                            chartSeries.Add(seriesTitle)
                        Next

                        Dim seriesTitleOther As New Series
                        For i As Double = startDateInLocal To endDateInLocal Step 86400
                            seriesTitleOther.Data.Add({i * 1000, 0})
                        Next
                        ' The catch-all sums all other titles in range. It carries the same "all
                        ' other apps" label as the app charts.
                        Dim readerTitleOther As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT date, SUM(seconds) AS fsum FROM statsTitle WHERE (date >= " & startString & " AND date <= " & endString & ")" & chartUsersFilter & " AND title NOT IN ('" & String.Join("','", topList.Select(Function(x) x.Replace("'", "''"))) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader
                        Do While readerTitleOther.Read
                            Dim chartDate As Double = Convert.ToDouble(readerTitleOther("date"))
                            chartDate = chartDate - (chartDate Mod 86400)
                            Dim index As Integer = seriesTitleOther.Data.FindIndex(Function(x) x(0) = chartDate * 1000)
                            If index >= 0 Then
                                seriesTitleOther.Data(index) = {chartDate * 1000, Math.Round(Convert.ToDouble(readerTitleOther("fsum")) / 60, 2)}
                            End If
                        Loop
                        seriesTitleOther.Label = "all other apps"
                        seriesTitleOther.Color = greyColors(1)
                        seriesTitleOther.Bars.FillColor = greyColors(0)
                        seriesTitleOther.HighlightColor = chartHighlightColor
                        seriesTitleOther.Bars.LineWidth = 1
                        chartSeries.Add(seriesTitleOther)

                    End If

            End Select
        Catch ex As Exception
        End Try
        ' The collected series are serialized in the order they were added. If nothing was added,
        ' the result is "[]".
        Return Newtonsoft.Json.JsonConvert.SerializeObject(chartSeries)
    End Function

End Class
