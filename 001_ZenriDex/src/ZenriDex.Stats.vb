' Builds day-by-day chart series from usage and blocking records in two SQLite connections,
' dbHelper and dbBrowser, and returns them as JSON for the chart named by chartId. SendStats first
' shifts the requested range by the local UTC offset. Each Select Case branch then builds every
' series the same way: a zero-filled timeline with one point per day, a query grouped by calendar
' day, and an overwrite of each point whose day matches. Ranked charts first pick their top names,
' then plot each name and one grey catch-all series for everything else. The method reads the
' shared settings, lastTheme, dbHelper and dbBrowser members. Failures are swallowed, so the JSON
' holds whatever series were finished before an error.
Imports Newtonsoft.Json
Imports Microsoft.Data.Sqlite

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes chartId to choose the branch. chartOptions is a block-list key or "all" for the top
    ''' charts, and a search term for the search charts. chartUsers is either "all" or one user name
    ''' matched against the user column. startDateIn and endDateIn are Unix seconds. Returns the
    ''' JSON text of the series list; an unknown chartId matches no Case and yields an empty list.
    ''' </summary>
    Public Function SendStats(chartId As String, chartOptions As String, chartUsers As String, startDateIn As Double, endDateIn As Double)

        'colors
        Dim chartColors() As String = New String() {"#EF4444", "#EAB308", "#65A30D", "#3b82f6", "#8b5cf6", "#ec4899",
                                                    "#bf3636", "#bb8f06", "#50820a", "#2f68c4"}
        ' chartColors holds ten entries, one per rank in a top-ten list, so a rank index from 0 to
        ' 9 always finds a colour. greyColors holds the fill and outline for the catch-all and
        ' no-block series.
        Dim greyColors() As String = New String() {"rgba(212, 212, 216, 1.0)", "rgba(212, 212, 216, 1.0)"}
        ' Alpha 0 makes the highlight fully transparent, so hovering a bar does not change its
        ' look.
        Dim highlightColor As String = "rgba(0, 0, 0, 0.0)"
        ' "system" follows lastTheme. Both entries of greyColors are the same grey; index 0
        ' fills the bars and index 1 outlines the remainder series.
        If settings.Options.Theme = "dark" OrElse (settings.Options.Theme = "system" AndAlso lastTheme = "dark") Then
            ' Dark grey replaces the light grey for both entries, so the fill and the outline stay
            ' identical in the dark theme.
            greyColors = New String() {"rgba(66, 66, 71, 1.0)", "rgba(66, 66, 71, 1.0)"}
        End If

        ' Series are appended in the order each branch builds them and are serialized as they are
        ' at the end. If an exception stops a branch partway, the list still contains every series
        ' added before the exception.
        Dim chartSeriesList As New List(Of Series)

        'adjust for local timezone
        Dim startDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).AddSeconds(startDateIn)
        ' The offset is added to the UTC instant, which moves the range into the same shifted
        ' scale as the timeline keys. Example: with the zone at UTC-5, local midnight arrives as
        ' 1699938000. Adding -18000 gives 1699920000, which is 19675 × 86400, an exact day
        ' boundary.
        Dim startDateInLocal As Double = startDateIn + TimeZoneInfo.Local.GetUtcOffset(startDateTime).TotalSeconds
        Dim endDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).AddSeconds(endDateIn)
        ' The end takes the offset in force at its own instant. A range that crosses a
        ' daylight-saving change can therefore shift its two ends by different amounts.
        Dim endDateInLocal As Double = endDateIn + TimeZoneInfo.Local.GetUtcOffset(endDateTime).TotalSeconds

        ' "F0" writes the shifted bound as a whole number with no decimal point. That text is
        ' spliced straight into every SQL WHERE clause below.
        Dim startDate As String = startDateInLocal.ToString("F0")
        Dim endDate As String = endDateInLocal.ToString("F0")

        ' Any exception escaping a branch lands in the empty Catch at the bottom of the method.
        ' Control then falls through to serialization of the partial list.
        Try

            'Website charts
            Select Case chartId

                ' Three series come from statsBlockedTime, one for each break value the queries
                ' use: 0, 1 and 3. Each series sums seconds per day and converts the total to
                ' minutes.
                Case "web-app-blocked-time"

                    ' Each of the three series has its own Try block. A failing query drops only
                    ' that series, and the remaining series are still built.
                    Try
                        Dim seriesBlockNoBreak As New Series

                        Dim tempDay As Double
                        ' The Double For loop includes the end value when it is hit exactly.
                        ' Example: a start of 1699920000 and an end of 1700179200 give four
                        ' points, keyed 1699920000000 through 1700179200000 ms. The x value is in
                        ' milliseconds and the y value starts at zero, so days without rows still
                        ' appear as zero bars.
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            seriesBlockNoBreak.Data.Add(New Double() {tempDay * 1000, 0})
                        Next

                        ' Both bounds are inclusive. Rows are grouped by their UTC calendar day
                        ' via strftime with 'unixepoch'. The bare date column returns the value
                        ' from one row of each group. Every row in a group shares the same UTC
                        ' day, so flooring any of them gives the same key.
                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsBlockedTime WHERE (date >= " & startDate & " AND date <= " & endDate & ") AND break = 0 GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            ' Subtracting the remainder floors the timestamp to the start of its
                            ' day. Example: 1700050000 Mod 86400 is 37200, so day = 1700012800.
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            ' The match is an exact Double comparison against the timeline keys in
                            ' milliseconds. A row lands only if the timeline started on a multiple
                            ' of 86400, so that its keys are day starts.
                            Dim i As Integer = seriesBlockNoBreak.Data.FindIndex(Function(x) x(0) = day * 1000)

                            ' A day outside the timeline, or one that misses every key, is skipped
                            ' silently, and its point stays at zero.
                            If i >= 0 Then
                                ' Seconds become minutes rounded to two places. Example: an fsum
                                ' of 5430 seconds becomes 90.5.
                                seriesBlockNoBreak.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        ' The reader is closed before the next command runs on the same
                        ' connection.
                        reader.Close()


                        seriesBlockNoBreak.Label = "blocked with no breaks"
                        ' The line colour and the bar fill use the same palette entry, so the
                        ' legend swatch matches the bars.
                        seriesBlockNoBreak.Color = chartColors(3)
                        seriesBlockNoBreak.Bars.FillColor = chartColors(3)
                        seriesBlockNoBreak.HighlightColor = highlightColor
                        chartSeriesList.Add(seriesBlockNoBreak)
                    Catch ex As Exception
                    End Try

                    Try
                        Dim seriesBlockBreak As New Series

                        Dim tempDay As Double
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            seriesBlockBreak.Data.Add(New Double() {tempDay * 1000, 0})
                        Next

                        ' This query differs from the previous series only in break = 1; the
                        ' timeline and the day matching are identical.
                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsBlockedTime WHERE (date >= " & startDate & " AND date <= " & endDate & ") AND break = 1 GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = seriesBlockBreak.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                seriesBlockBreak.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()


                        seriesBlockBreak.Label = "blocked with breaks"
                        seriesBlockBreak.Color = chartColors(9)
                        seriesBlockBreak.Bars.FillColor = chartColors(9)
                        seriesBlockBreak.HighlightColor = highlightColor
                        chartSeriesList.Add(seriesBlockBreak)
                    Catch ex As Exception
                    End Try

                    Try
                        Dim seriesNoBlock As New Series

                        Dim tempDay As Double
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            seriesNoBlock.Data.Add(New Double() {tempDay * 1000, 0})
                        Next

                        ' This query takes rows with break = 3. The series is drawn in the theme
                        ' grey with a one-pixel outline, not a palette colour.
                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsBlockedTime WHERE (date >= " & startDate & " AND date <= " & endDate & ") AND break = 3 GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = seriesNoBlock.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                seriesNoBlock.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()


                        seriesNoBlock.Label = "no blocks"
                        seriesNoBlock.Color = greyColors(1)
                        seriesNoBlock.Bars.FillColor = greyColors(0)
                        ' Only the grey series set a LineWidth of 1. The outline keeps the pale
                        ' fill visible against the background.
                        seriesNoBlock.Bars.LineWidth = 1
                        seriesNoBlock.HighlightColor = highlightColor
                        chartSeriesList.Add(seriesNoBlock)
                    Catch ex As Exception
                    End Try

                ' Builds two count series from the statsBlocked table: one read through dbBrowser
                ' and labelled websites, one read through dbHelper and labelled apps. Neither has
                ' its own Try, so an error here also skips every later step of this branch.
                Case "web-app-blocked"
                    Dim websiteSeries As New Series
                    Dim tempDay As Double
                    For tempDay = startDateInLocal To endDateInLocal Step 86400
                        websiteSeries.Data.Add(New Double() {tempDay * 1000, 0})
                    Next

                    ' COUNT(*) counts rows per UTC day rather than summing seconds, so these
                    ' values are plain counts and are not divided by 60.
                    Dim websiteReader As SqliteDataReader = New SqliteCommand("SELECT date, COUNT(*) FROM statsBlocked WHERE (date >= " & startDate & " AND date <= " & endDate & ") GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader()
                    While websiteReader.Read()
                        Dim day As Double = Convert.ToDouble(websiteReader("date")) - Convert.ToDouble(websiteReader("date")) Mod 86400

                        Dim i As Integer = websiteSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            ' The query gives COUNT(*) no alias, so the column is read back under
                            ' its literal name "COUNT(*)".
                            websiteSeries.Data(i) = New Double() {day * 1000, Convert.ToDouble(websiteReader("COUNT(*)"))}
                        End If
                    End While
                    websiteReader.Close()

                    websiteSeries.Label = "websites blocked"
                    websiteSeries.Color = chartColors(0)
                    websiteSeries.Bars.FillColor = chartColors(0)
                    websiteSeries.HighlightColor = highlightColor
                    chartSeriesList.Add(websiteSeries)

                    Dim appSeries As New Series
                    For tempDay = startDateInLocal To endDateInLocal Step 86400
                        appSeries.Data.Add(New Double() {tempDay * 1000, 0})
                    Next

                    ' The SQL is the same text as the website query but runs against dbHelper. The
                    ' two series therefore read the same-named table from different databases.
                    Dim appReader As SqliteDataReader = New SqliteCommand("SELECT date, COUNT(*) FROM statsBlocked WHERE (date >= " & startDate & " AND date <= " & endDate & ") GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                    While appReader.Read()
                        Dim day As Double = Convert.ToDouble(appReader("date")) - Convert.ToDouble(appReader("date")) Mod 86400

                        Dim i As Integer = appSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            appSeries.Data(i) = New Double() {day * 1000, Convert.ToDouble(appReader("COUNT(*)"))}
                        End If
                    End While
                    appReader.Close()

                    appSeries.Label = "apps blocked"
                    appSeries.Color = chartColors(6)
                    appSeries.Bars.FillColor = chartColors(6)
                    appSeries.HighlightColor = highlightColor
                    chartSeriesList.Add(appSeries)


                ' Ranks the domains by total seconds, keeps the first five, plots each one per
                ' day, and adds a grey series for every domain outside that top list.
                Case "web-top5"
                    'get top domains
                    'for each: graph usage by day
                    Dim optionsClause As String = ""
                    Dim userClause As String = "" 'all
                    ' Doubling single quotes keeps a name like O'Neil inside the SQL string
                    ' literal. "all" adds no filter at all.
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    If chartOptions <> "all" Then
                        ' Builds an IN list from the chosen block list's web entries, skipping any
                        ' entry with "*" or "/", so that only bare domains are compared. The whole
                        ' joined list is lower-cased at once. SQLite resolves the alias fdomain
                        ' inside WHERE to its SELECT expression.
                        optionsClause = " AND fdomain IN ('" & String.Join("','", New List(Of String)(From entry In settings.Blocks(chartOptions).Web Where Not entry.Contains("*") AndAlso Not entry.Contains("/") Select entry.Replace("'", "''"))).ToLower & "')"
                    End If

                    Dim topList As New List(Of String)
                    ' The fdomain expression cuts the text at the first "/". Example: "abc.io/x"
                    ' has INSTR 7, and SUBSTR from position 0 for 7 yields the 6 characters
                    ' "abc.io". With no slash, the length becomes LENGTH+1, so the whole value is
                    ' kept. Ranking is by SUM(seconds) descending.
                    Dim topListReader As SqliteDataReader = New SqliteCommand("SELECT SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) as fdomain FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & optionsClause & " GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 5", dbBrowser).ExecuteReader()
                    While topListReader.Read()
                        topList.Add(topListReader("fdomain").ToString)
                    End While
                    topListReader.Close()

                    ' Each ranked domain gets its own timeline and its own per-day query. The top
                    ' list must be read fully and its reader closed before these queries run.
                    For Each website As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay As Double
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay * 1000, 0})
                        Next

                        ' The per-domain query repeats the full SUBSTR expression instead of the
                        ' alias. It compares against the name exactly as the ranking query
                        ' returned it.
                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = website
                        ' The rank within topList picks the colour. Grouping makes the names
                        ' unique, so IndexOf returns each name's own position, from 0 to 4 here.
                        series.Color = chartColors(topList.IndexOf(website))
                        series.Bars.FillColor = chartColors(topList.IndexOf(website))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    ' The catch-all series covers every domain not in topList, using the same
                    ' timeline and minute conversion.
                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    ' This query applies the user filter but not the block-list filter. With a
                    ' block list chosen, it also counts domains outside that list.
                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other websites"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)

                ' Works the same as the top-five chart but keeps ten domains, so the rank index
                ' runs from 0 to 9 across all ten palette entries.
                Case "web-top10"

                    'get top domains
                    'for each: graph usage by day

                    Dim optionsClause As String = ""
                    Dim userClause As String = "" 'all
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    If chartOptions <> "all" Then
                        ' This is the same block-list filter as the top-five chart: bare domain
                        ' entries only, lower-cased, quotes doubled.
                        optionsClause = " AND fdomain IN ('" & String.Join("','", New List(Of String)(From entry In settings.Blocks(chartOptions).Web Where Not entry.Contains("*") AndAlso Not entry.Contains("/") Select entry.Replace("'", "''"))).ToLower & "')"
                    End If

                    Dim topList As New List(Of String)
                    ' LIMIT 10 caps the ranked list at the size of chartColors, so the colour
                    ' lookup below cannot run past the array.
                    Dim topListReader As SqliteDataReader = New SqliteCommand("SELECT SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) as fdomain FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & optionsClause & " GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 10", dbBrowser).ExecuteReader()
                    While topListReader.Read()
                        topList.Add(topListReader("fdomain").ToString)
                    End While
                    topListReader.Close()

                    For Each website As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay2 As Double
                        For tempDay2 = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay2 * 1000, 0})
                        Next

                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = website
                        ' The highest possible rank, 9, is the last entry of the ten-colour
                        ' palette.
                        series.Color = chartColors(topList.IndexOf(website))
                        series.Bars.FillColor = chartColors(topList.IndexOf(website))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other websites"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)


                ' Searches domains for the text in chartOptions and plots up to ten matches by
                ' total time, plus a grey catch-all series.
                Case "web-search-domain"

                    Dim userClause As String = "" 'all
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    ' An empty or missing search term yields a single all-zero series with an
                    ' empty label, so the chart still gets a timeline.
                    If chartOptions Is Nothing OrElse chartOptions = "" Then
                        Dim s As New Series
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            s.Data.Add(New Double() {tempDay * 1000, 0})
                        Next
                        s.Label = ""
                        chartSeriesList.Add(s)
                        ' Exit Select leaves the branch early. The outer flow still reaches
                        ' serialization with just the placeholder series.
                        Exit Select
                    End If

                    Dim topList As New List(Of String)
                    Dim topListCommand As SqliteCommand = Nothing
                    Dim topListReader As SqliteDataReader
                    If chartOptions.ToLower.StartsWith("file://") Then
                        topListCommand = New SqliteCommand("SELECT domain as fdomain FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND fdomain LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 10", dbBrowser)
                    Else
                        ' SQLite's LIKE ignores ASCII letter case by default. Wrapping the term in
                        ' % makes it match anywhere in the name.
                        topListCommand = New SqliteCommand("SELECT SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) as fdomain FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND fdomain LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY fdomain ORDER BY SUM(seconds) DESC LIMIT 10", dbBrowser)
                    End If

                    topListReader = topListCommand.ExecuteReader()

                    While topListReader.Read()
                        topList.Add(topListReader("fdomain").ToString)
                    End While
                    topListReader.Close()

                    For Each website As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay2 As Double
                        For tempDay2 = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay2 * 1000, 0})
                        Next

                        Dim cmd As SqliteCommand
                        If chartOptions.ToLower.StartsWith("file://") Then
                            cmd = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND domain = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser)
                        Else
                            ' Other searches match the host part, using the same SUBSTR cut the
                            ' ranking used.
                            cmd = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1)) = '" & website.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser)
                        End If
                        Dim reader As SqliteDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = website
                        series.Color = chartColors(topList.IndexOf(website))
                        series.Bars.FillColor = chartColors(topList.IndexOf(website))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    ' The catch-all compares names in the form the top list picked them:
                    ' whole domains for a file:// search, host parts otherwise.
                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM stats WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND " & If(chartOptions.ToLower.StartsWith("file://"), "domain", "SUBSTR(domain, 0, IFNULL(NULLIF(INSTR(domain, '/'),0),LENGTH(domain)+1))") & " NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbBrowser).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other websites"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)

                ' Ranks applications by total seconds using the file name after the last "/",
                ' plots the top five per day, and adds a grey catch-all series.
                Case "app-top5"
                    'get top apps
                    'for each: graph usage by day

                    Dim optionsClause As String = ""
                    Dim userClause As String = "" 'all
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    If chartOptions <> "all" Then
                        ' Only entries starting with "file:" or "win10:" are used. Each keeps just
                        ' the text after its last "/" so it compares like ffile, then the joined
                        ' list is lower-cased.
                        optionsClause = " AND ffile IN ('" & String.Join("','", New List(Of String)(From entry In settings.Blocks(chartOptions).Apps Where entry.StartsWith("file:") OrElse entry.StartsWith("win10:") Select entry.Substring(entry.LastIndexOf("/") + 1).Replace("'", "''"))).ToLower & "')"
                    End If

                    Dim topList As New List(Of String)
                    ' ffile keeps the text after the last "/". Example: "C:/a/b.exe" minus its
                    ' slashes is "C:ab.exe"; RTRIM strips those characters from the end, leaving
                    ' "C:/a/"; REPLACE removes that prefix, leaving "b.exe". With no slash, RTRIM
                    ' leaves nothing and REPLACE returns the file unchanged.
                    Dim topListReader As SqliteDataReader = New SqliteCommand("SELECT REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') AS ffile FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & optionsClause & " GROUP BY ffile ORDER BY SUM(seconds) DESC LIMIT 5", dbHelper).ExecuteReader()
                    While topListReader.Read()
                        topList.Add(topListReader("ffile").ToString)
                    End While
                    topListReader.Close()

                    For Each app As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay As Double
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay * 1000, 0})
                        Next

                        ' Each application is matched by recomputing the same last-segment
                        ' expression, so paths in different folders that end in the same name are
                        ' summed together.
                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') = '" & app.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = app
                        series.Color = chartColors(topList.IndexOf(app))
                        series.Bars.FillColor = chartColors(topList.IndexOf(app))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    ' The catch-all series, like the domain version, filters by user only, so it
                    ' ignores the block-list filter used for ranking.
                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other apps"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)

                ' Works the same as the application top five but keeps ten names, which uses every
                ' palette entry.
                Case "app-top10"
                    'get top apps
                    'for each: graph usage by day

                    Dim optionsClause As String = ""
                    Dim userClause As String = "" 'all
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    If chartOptions <> "all" Then
                        optionsClause = " AND ffile IN ('" & String.Join("','", New List(Of String)(From entry In settings.Blocks(chartOptions).Apps Where entry.StartsWith("file:") OrElse entry.StartsWith("win10:") Select entry.Substring(entry.LastIndexOf("/") + 1).Replace("'", "''"))).ToLower & "')"
                    End If

                    Dim topList As New List(Of String)
                    Dim topListReader As SqliteDataReader = New SqliteCommand("SELECT REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') AS ffile FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & optionsClause & " GROUP BY ffile ORDER BY SUM(seconds) DESC LIMIT 10", dbHelper).ExecuteReader()
                    While topListReader.Read()
                        topList.Add(topListReader("ffile").ToString)
                    End While
                    topListReader.Close()

                    For Each app As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay As Double
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay * 1000, 0})
                        Next

                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') = '" & app.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = app
                        series.Color = chartColors(topList.IndexOf(app))
                        series.Bars.FillColor = chartColors(topList.IndexOf(app))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other apps"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)

                ' Searches application file names for the term and plots up to ten matches, plus a
                ' grey catch-all series for everything else.
                Case "app-search-name"
                    'search for all apps w/ name & graph each

                    Dim userClause As String = "" 'all
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    If chartOptions Is Nothing OrElse chartOptions = "" Then
                        Dim s As New Series
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            s.Data.Add(New Double() {tempDay * 1000, 0})
                        Next
                        s.Label = ""
                        chartSeriesList.Add(s)
                        Exit Select
                    End If

                    Dim topList As New List(Of String)
                    ' The LIKE runs on the alias ffile, so the term is tested against the name
                    ' after the last "/" and not against the folder path.
                    Dim topListReader As SqliteDataReader = New SqliteCommand("SELECT REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') AS ffile FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND ffile LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY ffile ORDER BY SUM(seconds) DESC LIMIT 10", dbHelper).ExecuteReader()

                    While topListReader.Read()
                        topList.Add(topListReader("ffile").ToString)
                    End While
                    topListReader.Close()

                    For Each app As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay2 As Double
                        For tempDay2 = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay2 * 1000, 0})
                        Next

                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') = '" & app.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = app
                        series.Color = chartColors(topList.IndexOf(app))
                        series.Bars.FillColor = chartColors(topList.IndexOf(app))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsApp WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND REPLACE(file, RTRIM(file, REPLACE(file, '/', '')), '') NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other apps"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)

                ' Searches window titles in statsTitle for the term. It plots up to ten matching
                ' titles by total time, plus a grey series for all other titles.
                Case "app-search-title"
                    'search for all titles w/ name & graph each

                    Dim userClause As String = "" 'all
                    If chartUsers <> "all" Then
                        userClause = " AND user = '" & chartUsers.Replace("'", "''") & "'"
                    End If

                    If chartOptions Is Nothing OrElse chartOptions = "" Then
                        Dim s As New Series
                        For tempDay = startDateInLocal To endDateInLocal Step 86400
                            s.Data.Add(New Double() {tempDay * 1000, 0})
                        Next
                        s.Label = ""
                        chartSeriesList.Add(s)
                        Exit Select
                    End If

                    Dim topList As New List(Of String)
                    ' Titles are grouped exactly as stored. Two titles that differ only in case
                    ' are ranked and plotted as separate entries.
                    Dim topListReader As SqliteDataReader = New SqliteCommand("SELECT title FROM statsTitle WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND title LIKE '%" & chartOptions.Replace("'", "''").ToLower & "%' GROUP BY title ORDER BY SUM(seconds) DESC LIMIT 10", dbHelper).ExecuteReader()

                    While topListReader.Read()
                        topList.Add(topListReader("title").ToString)
                    End While
                    topListReader.Close()

                    For Each title As String In topList
                        Dim series As New Series

                        'clean data
                        Dim tempDay2 As Double
                        For tempDay2 = startDateInLocal To endDateInLocal Step 86400
                            series.Data.Add(New Double() {tempDay2 * 1000, 0})
                        Next

                        ' Each title is compared with plain equality after its quotes are doubled,
                        ' which matches the grouped value exactly.
                        Dim reader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsTitle WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND title = '" & title.Replace("'", "''") & "' GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                        While reader.Read()
                            Dim day As Double = Convert.ToDouble(reader("date")) - Convert.ToDouble(reader("date")) Mod 86400

                            Dim i As Integer = series.Data.FindIndex(Function(x) x(0) = day * 1000)

                            If i >= 0 Then
                                series.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(reader("fsum")) / 60, 2)}
                            End If
                        End While
                        reader.Close()

                        series.Label = title
                        series.Color = chartColors(topList.IndexOf(title))
                        series.Bars.FillColor = chartColors(topList.IndexOf(title))
                        series.HighlightColor = highlightColor
                        chartSeriesList.Add(series)
                    Next

                    Dim otherSeries As New Series

                    'clean data
                    Dim tempDay3 As Double
                    For tempDay3 = startDateInLocal To endDateInLocal Step 86400
                        otherSeries.Data.Add(New Double() {tempDay3 * 1000, 0})
                    Next

                    ' The NOT IN list holds the ranked titles. The catch-all therefore sums every
                    ' other title in the range, including titles that did not match the search.
                    Dim otherReader As SqliteDataReader = New SqliteCommand("SELECT date, SUM(seconds) AS fsum FROM statsTitle WHERE (date >= " & startDate & " AND date <= " & endDate & ")" & userClause & " AND title NOT IN ('" & String.Join("','", From x In topList Select x.Replace("'", "''")) & "') GROUP BY strftime('%Y-%m-%d', date, 'unixepoch')", dbHelper).ExecuteReader()
                    While otherReader.Read()
                        Dim day As Double = Convert.ToDouble(otherReader("date")) - Convert.ToDouble(otherReader("date")) Mod 86400

                        Dim i As Integer = otherSeries.Data.FindIndex(Function(x) x(0) = day * 1000)

                        If i >= 0 Then
                            otherSeries.Data(i) = New Double() {day * 1000, Math.Round(Convert.ToDouble(otherReader("fsum")) / 60, 2)}
                        End If
                    End While
                    otherReader.Close()

                    otherSeries.Label = "all other apps"
                    otherSeries.Color = greyColors(1)
                    otherSeries.Bars.FillColor = greyColors(0)
                    otherSeries.HighlightColor = highlightColor
                    otherSeries.Bars.LineWidth = 1
                    chartSeriesList.Add(otherSeries)

            End Select
        Catch ex As Exception
        End Try

        ' Whatever series were built, including none, are serialized to JSON with Json.NET. Each
        ' data point comes out as a two-number array of milliseconds and value.
        Return JsonConvert.SerializeObject(chartSeriesList)

    End Function

End Class
