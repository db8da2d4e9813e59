Imports System.Data.SQLite
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports Microsoft.Toolkit.Uwp.Notifications
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports Microsoft.Win32
Imports System.Runtime.CompilerServices

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns the seconds logged for a block from startTime (inclusive) to endTime (exclusive).
    ''' The total is built one date bucket at a time: blocked-site seconds, minus matching exception
    ''' seconds, plus blocked-app seconds, kept within 0..60, and the buckets are then summed. A
    ''' users value other than "all" limits rows to the current Windows user. Any exception is
    ''' swallowed and the method returns whatever time holds, which is 0 unless the Frozen Turkey
    ''' query has already set it.
    ''' </summary>
    Private Function GetSecondsSpentOn(blockId As String, users As String, startTime As DateTime, endTime As DateTime) As Integer
        Dim time As Integer = 0

        Try

            ' The bounds become whole seconds since 1970-01-01 by plain subtraction, with no
            ' time-zone conversion. They are formatted without decimals so they can be spliced
            ' into the SQL text.
            Dim startTimeEpoch As String = startTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endTimeEpoch As String = endTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")

            ' Single quotes are doubled so the user name stays inside its SQL string literal.
            Dim userStr As String = Environment.UserName.Replace("'", "''")
            Dim userSqlStr As String = ""
            If users <> "all" Then
                userSqlStr = " AND user = '" + userStr + "'"
            End If

            ' For a Frozen Turkey block, all of statsApp in the range counts, whatever apps the
            ' block lists, and no 60-second cap applies. If no rows match, SUM returns NULL,
            ' ToString gives an empty string, TryParse fails and time is set to 0.
            If blockId = "Frozen Turkey" OrElse blockId.StartsWith("Frozen Turkey,") Then
                Integer.TryParse(New SQLiteCommand("SELECT SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr, dbHelper).ExecuteScalar().ToString(), time)
            Else
                ' Collects the exception entries whose seconds are later subtracted from
                ' blocked-site time.
                Dim exceptionDomains As New List(Of String)
#Disable Warning IDE0028 ' Simplify collection initialization
                ' Keys are values from the date column and values are seconds for that date. Main
                ' buckets are capped at 60 as time is added; strict buckets are only clamped when
                ' they are merged.
                Dim getSecondsByDate As New Dictionary(Of Double, Double)()
                Dim getSecondsByDateStrict As New Dictionary(Of Double, Double)()
#Enable Warning IDE0028 ' Simplify collection initialization

                ' Each exception is checked against each blocked domain. Wildcard exceptions are
                ' always kept; others are kept only when one entry is a subdomain or path of the
                ' other. Example: blocked example.com and exception docs.example.com fit
                ' ^(.*\.)?example.com(\/.*)?$, so docs.example.com is kept.
                Dim webDomains As String() = settings.Blocks(blockId).Web.Distinct().ToArray()
                For Each webDomainToMatch As String In webDomains
                    For Each exceptionDomainToMatch As String In settings.Blocks(blockId).Exceptions.Distinct()
                        If exceptionDomainToMatch.Contains("*") Then
                            exceptionDomains.Add(exceptionDomainToMatch)
                        ElseIf Regex.IsMatch(exceptionDomainToMatch, "^(.*\.)?" + EscapeRegex(webDomainToMatch) + "(\/.*)?$") Or Regex.IsMatch(webDomainToMatch, "^(.*\.)?" + EscapeRegex(exceptionDomainToMatch) + "(\/.*)?$") Then
                            exceptionDomains.Add(exceptionDomainToMatch)
                        End If
                    Next
                Next

                ' First pass: adds blocked-site seconds to each date bucket and caps the bucket at
                ' 60 after every addition.
                For Each blockedDomainToMatch As String In settings.Blocks(blockId).Web.Distinct()
                    ' Turns the block entry into a LIKE pattern. A literal % is escaped with the
                    ' ESCAPE character, * becomes the % wildcard, and single quotes are doubled
                    ' for the SQL literal.
                    Dim formattedDomainToMatch As String = blockedDomainToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim commandGetSecondsByDate As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (domain LIKE '" + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "?%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                    Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                    While readerGetSecondsByDate.Read()
                        ' Rows for different blocked domains can share a date, so their seconds
                        ' accumulate in one bucket.
                        Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                        If getSecondsByDate.ContainsKey(key) Then
                            getSecondsByDate(key) = getSecondsByDate(key) + Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                        Else
                            getSecondsByDate(key) = Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                        End If
                        ' The cap keeps a date at 60 even when several domains overlap. Example:
                        ' two domains logging 40 seconds each on one date add to 80, which is
                        ' stored as 60.
                        If getSecondsByDate(key) > 60 Then
                            getSecondsByDate(key) = 60
                        End If
                    End While
                    readerGetSecondsByDate.Close()
                Next

                ' Second pass: runs the same six-way match for each distinct collected exception
                ' (one can be collected once per blocked domain) and subtracts its seconds once. It
                ' must come after the first pass, since it only reduces buckets that already exist.
                For Each exceptionDomainToMatch As String In exceptionDomains.Distinct()
                    Dim formattedDomainToMatch As String = exceptionDomainToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim commandGetSecondsByDate As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (domain LIKE '" + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "?%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                    Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                    While readerGetSecondsByDate.Read()
                        Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                        ' Exception time on dates with no blocked-site time is ignored, and any
                        ' result below 0 is clamped to 0.
                        If getSecondsByDate.ContainsKey(key) Then
                            getSecondsByDate(key) = getSecondsByDate(key) - Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            If getSecondsByDate(key) < 0 Then
                                getSecondsByDate(key) = 0
                            End If
                        End If
                    End While
                    readerGetSecondsByDate.Close()
                Next

                ' Third pass: adds app and window-title time after the subtraction, so exceptions
                ' never reduce it. Example on one date: 50 web seconds minus 30 exception seconds
                ' leaves 20, then 50 app seconds raise it to 70, which is capped at 60.
                For Each appToMatch As String In settings.Blocks(blockId).Apps.Distinct()
                    Dim formattedAppToMatch As String = appToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim commandGetSecondsByDate As SQLiteCommand = Nothing
                    ' The prefix picks the table and the match rule. An entry with any other
                    ' prefix leaves the command as Nothing and is skipped.
                    If formattedAppToMatch.StartsWith("file:") Then
                        ' "file:" compares for equality against both the lowercased full path and
                        ' its last segment. Example: file:C:/Games/x.exe is compared with
                        ' c:/games/x.exe and with x.exe.
                        Dim fileToMatch As String = formattedAppToMatch.Substring(5).ToLowerInvariant()
                        Dim fileToMatchStrippedPath As String = fileToMatch.Substring(fileToMatch.LastIndexOf("/") + 1)
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (file = '" + fileToMatch + "' OR file = '" + fileToMatchStrippedPath + "') GROUP BY date", dbHelper)
                    ElseIf formattedAppToMatch.StartsWith("win10:") Then
                        ' "win10:" matches any file ending in the name that sits under a
                        ' windowsapps or systemapps folder.
                        Dim fileToMatch As String = formattedAppToMatch.Substring(6).ToLowerInvariant()
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (file LIKE '%/windowsapps/%" + fileToMatch + "' OR file LIKE '%/systemapps/%" + fileToMatch + "') GROUP BY date", dbHelper)
                    ElseIf formattedAppToMatch.StartsWith("folder:") Then
                        ' "folder:" matches every file whose path starts with the lowercased
                        ' folder.
                        Dim folderToMatch As String = formattedAppToMatch.Substring(7).ToLowerInvariant()
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND file LIKE '" + folderToMatch + "%' ESCAPE '\' GROUP BY date", dbHelper)
                    ElseIf formattedAppToMatch.StartsWith("title:") Then
                        ' "title:" matches window titles with LIKE, so a * in the entry acts as a
                        ' wildcard.
                        Dim titleToMatch As String = formattedAppToMatch.Substring(6).ToLowerInvariant()
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND title LIKE '" + titleToMatch + "' ESCAPE '\' GROUP BY date", dbHelper)
                    End If
                    If commandGetSecondsByDate IsNot Nothing Then
                        Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                        While readerGetSecondsByDate.Read()
                            Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                            If getSecondsByDate.ContainsKey(key) Then
                                getSecondsByDate(key) = getSecondsByDate(key) + Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            Else
                                getSecondsByDate(key) = Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            End If
                            ' The same 60-second cap as the web pass, applied after each app's
                            ' seconds are added.
                            If getSecondsByDate(key) > 60 Then
                                getSecondsByDate(key) = 60
                            End If
                        End While
                        readerGetSecondsByDate.Close()
                    End If
                Next

                'BOOKMARK: strict
                If settings.Options.StatsStrict = "true" Then
                    ' Runs only when Options.StatsStrict is the string "true". It repeats all three
                    ' passes against statsStrict, statsAppStrict and statsTitleStrict, collecting
                    ' into a separate dictionary.
                    For Each blockedDomainToMatch As String In settings.Blocks(blockId).Web.Distinct()
                        Dim formattedDomainToMatch As String = blockedDomainToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim commandGetSecondsByDate As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (domain LIKE '" + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "?%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                        Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                        While readerGetSecondsByDate.Read()
                            Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                            ' Unlike the main pass, strict buckets are not capped while seconds
                            ' are added.
                            If getSecondsByDateStrict.ContainsKey(key) Then
                                getSecondsByDateStrict(key) = getSecondsByDateStrict(key) + Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            Else
                                getSecondsByDateStrict(key) = Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            End If
                        End While
                        readerGetSecondsByDate.Close()
                    Next

                    For Each exceptionDomainToMatch As String In exceptionDomains.Distinct()
                        Dim formattedDomainToMatch As String = exceptionDomainToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim commandGetSecondsByDate As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsStrict WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (domain LIKE '" + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "?%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                        Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                        While readerGetSecondsByDate.Read()
                            Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                            ' Strict exception time is subtracted without clamping, so a bucket
                            ' can go negative until the merge below.
                            If getSecondsByDateStrict.ContainsKey(key) Then
                                getSecondsByDateStrict(key) = getSecondsByDateStrict(key) - Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            End If
                        End While
                        readerGetSecondsByDate.Close()
                    Next

                    ' Strict app lookups use the same prefix rules as the main app pass, but read
                    ' the Strict tables.
                    For Each appToMatch As String In settings.Blocks(blockId).Apps.Distinct()
                        Dim formattedAppToMatch As String = appToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                        Dim commandGetSecondsByDate As SQLiteCommand = Nothing
                        If formattedAppToMatch.StartsWith("file:") Then
                            Dim fileToMatch As String = formattedAppToMatch.Substring(5).ToLowerInvariant()
                            Dim fileToMatchStrippedPath As String = fileToMatch.Substring(fileToMatch.LastIndexOf("/") + 1)
                            commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (file = '" + fileToMatch + "' OR file = '" + fileToMatchStrippedPath + "') GROUP BY date", dbHelper)
                        ElseIf formattedAppToMatch.StartsWith("win10:") Then
                            Dim fileToMatch As String = formattedAppToMatch.Substring(6).ToLowerInvariant()
                            commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (file LIKE '%/windowsapps/%" + fileToMatch + "' OR file LIKE '%/systemapps/%" + fileToMatch + "') GROUP BY date", dbHelper)
                        ElseIf formattedAppToMatch.StartsWith("folder:") Then
                            Dim folderToMatch As String = formattedAppToMatch.Substring(7).ToLowerInvariant()
                            commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsAppStrict WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND file LIKE '" + folderToMatch + "%' ESCAPE '\' GROUP BY date", dbHelper)
                        ElseIf formattedAppToMatch.StartsWith("title:") Then
                            Dim titleToMatch As String = formattedAppToMatch.Substring(6).ToLowerInvariant()
                            commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsTitleStrict WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND title LIKE '" + titleToMatch + "' ESCAPE '\' GROUP BY date", dbHelper)
                        End If
                        If commandGetSecondsByDate IsNot Nothing Then
                            Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                            While readerGetSecondsByDate.Read()
                                Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                                If getSecondsByDateStrict.ContainsKey(key) Then
                                    getSecondsByDateStrict(key) = getSecondsByDateStrict(key) + Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                                Else
                                    getSecondsByDateStrict(key) = Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                                End If
                            End While
                            readerGetSecondsByDate.Close()
                        End If
                    Next

                    ' Adds each strict bucket into the main dictionary, then clamps that date to
                    ' 0..60. Example: main 45 plus strict 30 gives 75, stored as 60; a strict-only
                    ' bucket of -10 is stored as 0. Dates with no strict entry keep their earlier
                    ' value.
                    For Each kvp In getSecondsByDateStrict
                        If getSecondsByDate.ContainsKey(kvp.Key) Then
                            getSecondsByDate(kvp.Key) = getSecondsByDate(kvp.Key) + kvp.Value
                        Else
                            getSecondsByDate(kvp.Key) = kvp.Value
                        End If

                        If getSecondsByDate(kvp.Key) > 60 Then
                            getSecondsByDate(kvp.Key) = 60
                        ElseIf getSecondsByDate(kvp.Key) < 0 Then
                            getSecondsByDate(kvp.Key) = 0
                        End If
                    Next
                End If

                'BOOKMARK: strict
                time = CInt(getSecondsByDate.Sum(Function(entry) entry.Value))
            End If

        Catch ex As Exception

        End Try

        Return time
    End Function

    ''' <summary>
    ''' Counts usage sessions for a block in a range. It builds the same date buckets as
    ''' GetSecondsSpentOn, without the strict tables, then walks them in date order. Each positive
    ''' bucket adds one minute to an open session. An empty bucket, a gap of more than 60 between
    ''' dates, or reaching maxSessionDurationInMinutes (when it is above 0) closes the session.
    ''' Exceptions are swallowed and the count reached so far is returned.
    ''' </summary>
    Private Function GetSessionsFor(blockId As String, startTime As DateTime, endTime As DateTime, maxSessionDurationInMinutes As Integer) As Integer
        Dim sessions As Integer = 0

        Try
            Dim getSecondsByDate As New Dictionary(Of Double, Double)()
            Dim exceptionDomains As New List(Of String)

            Dim startTimeEpoch As String = startTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")
            Dim endTimeEpoch As String = endTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")

            ' The current time goes through the same epoch arithmetic and string formatting, then
            ' is converted back to a number, so it is in the same units as the date keys.
            Dim timeNowEpoch As Double = Now.Subtract(New DateTime(1970, 1, 1)).TotalSeconds.ToString("F0")

            Dim userStr As String = Environment.UserName.Replace("'", "''")
            Dim userSqlStr As String = ""
            ' Unlike GetSecondsSpentOn, the user filter here comes from the block's own Users
            ' setting.
            If settings.Blocks(blockId).Users <> "all" Then
                userSqlStr = " AND user = '" + userStr + "'"
            End If

            If blockId = "Frozen Turkey" OrElse blockId.StartsWith("Frozen Turkey,") Then
                ' For Frozen Turkey, every app row counts, grouped by date and capped at 60 per
                ' bucket, so use of any app makes a date active.
                Dim command As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " GROUP BY date", dbHelper)
                Dim reader As SQLiteDataReader = command.ExecuteReader()

                While reader.Read()
                    Dim key As Double = Convert.ToDouble(reader("date"))
                    If getSecondsByDate.ContainsKey(key) Then
                        getSecondsByDate(key) = getSecondsByDate(key) + Convert.ToDouble(reader("SUM(seconds)"))
                    Else
                        getSecondsByDate(key) = Convert.ToDouble(reader("SUM(seconds)"))
                    End If
                    If getSecondsByDate(key) > 60 Then
                        getSecondsByDate(key) = 60
                    End If
                End While
                reader.Close()
            Else
                ' Same exception collection and three passes as GetSecondsSpentOn: a 60-second cap
                ' on additions, a clamp at 0 after subtraction, and app time added last.
                Dim webDomains As String() = settings.Blocks(blockId).Web.Distinct().ToArray()
                For Each webDomainToMatch As String In webDomains
                    For Each exceptionDomainToMatch As String In settings.Blocks(blockId).Exceptions.Distinct()
                        If exceptionDomainToMatch.Contains("*") Then
                            exceptionDomains.Add(exceptionDomainToMatch)
                        ElseIf Regex.IsMatch(exceptionDomainToMatch, "^(.*\.)?" + EscapeRegex(webDomainToMatch) + "(\/.*)?$") OrElse Regex.IsMatch(webDomainToMatch, "^(.*\.)?" + EscapeRegex(exceptionDomainToMatch) + "(\/.*)?$") Then
                            exceptionDomains.Add(exceptionDomainToMatch)
                        End If
                    Next
                Next

                For Each blockedDomainToMatch As String In settings.Blocks(blockId).Web.Distinct()
                    Dim formattedDomainToMatch As String = blockedDomainToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim commandGetSecondsByDate As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (domain LIKE '" + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "?%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                    Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                    While readerGetSecondsByDate.Read()
                        Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                        If getSecondsByDate.ContainsKey(key) Then
                            getSecondsByDate(key) = getSecondsByDate(key) + Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                        Else
                            getSecondsByDate(key) = Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                        End If
                        If getSecondsByDate(key) > 60 Then
                            getSecondsByDate(key) = 60
                        End If
                    End While
                    readerGetSecondsByDate.Close()
                Next

                ' An exception can bring a date down to 0, and the walk below treats that date as
                ' a break in the session.
                For Each exceptionDomainToMatch As String In exceptionDomains.Distinct()
                    Dim formattedDomainToMatch As String = exceptionDomainToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim commandGetSecondsByDate As SQLiteCommand = New SQLiteCommand("SELECT date, SUM(seconds) FROM stats WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (domain LIKE '" + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "/%' ESCAPE '\' OR domain LIKE '" + formattedDomainToMatch + "?%' ESCAPE '\' OR domain LIKE '%." + formattedDomainToMatch + "?%' ESCAPE '\') GROUP BY date", dbBrowser)
                    Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                    While readerGetSecondsByDate.Read()
                        Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                        If getSecondsByDate.ContainsKey(key) Then
                            getSecondsByDate(key) = getSecondsByDate(key) - Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            If getSecondsByDate(key) < 0 Then
                                getSecondsByDate(key) = 0
                            End If
                        End If
                    End While
                    readerGetSecondsByDate.Close()
                Next

                For Each appToMatch As String In settings.Blocks(blockId).Apps.Distinct()
                    Dim formattedAppToMatch As String = appToMatch.Replace("%", "\%").Replace("*", "%").Replace("'", "''")
                    Dim commandGetSecondsByDate As SQLiteCommand = Nothing
                    If formattedAppToMatch.StartsWith("file:") Then
                        Dim fileToMatch As String = formattedAppToMatch.Substring(5).ToLowerInvariant()
                        Dim fileToMatchStrippedPath As String = fileToMatch.Substring(fileToMatch.LastIndexOf("/") + 1)
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (file = '" + fileToMatch + "' OR file = '" + fileToMatchStrippedPath + "') GROUP BY date", dbHelper)
                    ElseIf formattedAppToMatch.StartsWith("win10:") Then
                        Dim fileToMatch As String = formattedAppToMatch.Substring(6).ToLowerInvariant()
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND (file LIKE '%/windowsapps/%" + fileToMatch + "' OR file LIKE '%/systemapps/%" + fileToMatch + "') GROUP BY date", dbHelper)
                    ElseIf formattedAppToMatch.StartsWith("folder:") Then
                        Dim folderToMatch As String = formattedAppToMatch.Substring(7).ToLowerInvariant()
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsApp WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND file LIKE '" + folderToMatch + "%' ESCAPE '\' GROUP BY date", dbHelper)
                    ElseIf formattedAppToMatch.StartsWith("title:") Then
                        Dim titleToMatch As String = formattedAppToMatch.Substring(6).ToLowerInvariant()
                        commandGetSecondsByDate = New SQLiteCommand("SELECT date, SUM(seconds) FROM statsTitle WHERE (date >= " + startTimeEpoch + " AND date < " + endTimeEpoch + ")" + userSqlStr + " AND title LIKE '" + titleToMatch + "' ESCAPE '\' GROUP BY date", dbHelper)
                    End If
                    If commandGetSecondsByDate IsNot Nothing Then
                        Dim readerGetSecondsByDate As SQLiteDataReader = commandGetSecondsByDate.ExecuteReader()
                        While readerGetSecondsByDate.Read()
                            Dim key As Double = Convert.ToDouble(readerGetSecondsByDate("date"))
                            If getSecondsByDate.ContainsKey(key) Then
                                getSecondsByDate(key) = getSecondsByDate(key) + Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            Else
                                getSecondsByDate(key) = Convert.ToDouble(readerGetSecondsByDate("SUM(seconds)"))
                            End If
                            If getSecondsByDate(key) > 60 Then
                                getSecondsByDate(key) = 60
                            End If
                        End While
                        readerGetSecondsByDate.Close()
                    End If
                Next
            End If

            Dim openSession As Boolean = False
            Dim timeFromSession As Integer = 0

            ' Sorting by date is needed because the walk compares each date with the one after it.
            Dim sortedEntries As List(Of KeyValuePair(Of Double, Double)) = getSecondsByDate.OrderBy(Function(x) x.Key).ToList()

            For i As Integer = 0 To sortedEntries.Count() - 1
                Dim key As Double = sortedEntries(i).Key
                ' Example with maximum 0, dates 0, 60, 120 and 300 all positive, and the last date
                ' long past. Date 0 opens session 1, and gaps of 60 keep it open through 120. The
                ' gap of 180 closes it. Date 300 opens session 2, which closes because now is more
                ' than 90 seconds later. Result: 2.
                If getSecondsByDate(key) > 0 Then
                    If openSession = False Then
                        openSession = True
                        sessions += 1
                        ' A new session starts its count at one bucket.
                        timeFromSession = 1
                    Else
                        timeFromSession += 1
                    End If

                    ' Example with maximum 2 and dates 0, 60 and 120: date 0 opens session 1, date
                    ' 60 brings the count to 2 and closes it, and date 120 opens session 2.
                    If maxSessionDurationInMinutes > 0 AndAlso timeFromSession >= maxSessionDurationInMinutes Then
                        openSession = False
                    End If
                Else
                    openSession = False
                End If

                ' Dates at most 60 apart continue a session. For the last date, the session stays
                ' open only if that date is within 90 seconds of now.
                If i < sortedEntries.Count() - 1 Then
                    If sortedEntries(i + 1).Key - key > 60 Then openSession = False
                Else
                    If timeNowEpoch - key > 90 Then openSession = False
                End If

                ' Resetting here makes the next positive bucket start a fresh count.
                If openSession = False Then
                    timeFromSession = 0
                End If
            Next

            ' A session left open because its last date is within 90 seconds of now is taken off
            ' the count. In the first example above, a last date 30 seconds ago would give 1
            ' instead of 2.
            If openSession = True AndAlso sessions > 0 Then
                sessions = sessions - 1
            End If
        Catch ex As Exception
        End Try

        Return sessions
    End Function

    ''' <summary>
    ''' Saves the whole settings object as one row under key 'settings', inside a transaction. The
    ''' serialized JSON goes through a helper before it is bound as a parameter, so the stored value
    ''' is that helper's output.
    ''' </summary>
    Public Sub WriteSettingsToDatabase()
        Try
            ' If anything throws before Commit, disposing the uncommitted transaction rolls it
            ' back, so a failed save leaves the earlier row in place.
            Using transaction As SQLiteTransaction = dbApp.BeginTransaction()
                ' INSERT OR REPLACE swaps out an existing row that conflicts on a unique key
                ' instead of failing.
                Using command As New SQLiteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @settings)", dbApp, transaction)
                    command.Parameters.AddWithValue("@settings", ObfuscateString(JsonConvert.SerializeObject(settings), 17))

                    command.ExecuteNonQuery()
                End Using

                transaction.Commit()
            End Using
        Catch ex As Exception
            ' Failures are logged and shown to the user in a message box; since the method returns
            ' nothing, callers cannot tell that the save failed.
            WriteError(ex)
            MsgBox("Your settings could not be saved. Try closing and reopening the ZenriDex Blocker window.", MsgBoxStyle.Exclamation, "Error Saving Settings")
        End Try
    End Sub

    ''' <summary>
    ''' A right click only enables the context menu; a left click toggles the window through
    ''' OpenWindow.
    ''' </summary>
    Private Sub SysTray_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles tray.MouseClick

        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            trayMenu.Enabled = True
        ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then
            ' Passing Not Visible means the browser is refreshed only when the window was hidden
            ' before this click.
            OpenWindow(Not Visible)
        End If

    End Sub

    Private Sub TrayAbout_Click(sender As Object, e As EventArgs) Handles trayAbout.Click
        ShowInfo()

    End Sub

    ''' <summary>
    ''' Behaves the same as a left click on the tray icon.
    ''' </summary>
    Private Sub TrayOpen_Click(sender As Object, e As System.EventArgs) Handles trayOpen.Click
        OpenWindow(Not Visible)
    End Sub

    ''' <summary>
    ''' Brings the main window forward, first hiding the status form unless it was dragged. When
    ''' refresh is True, the web browser control is reloaded after the form is shown.
    ''' </summary>
    Sub OpenWindow(refresh As Boolean)
        appOpening = True

        If statusFormDragged = False Then
            statusForm.Hide()
            statusFormDisplayed = False
            statusFormTimer.Stop()
            statusFormTimer.Dispose()
        End If

        ' The taskbar button is turned on before Show, so the window appears in the taskbar when
        ' it is opened from the tray.
        Me.ShowInTaskbar = True
        ' Restores the maximized state when shouldReopenAppMaximized is set; otherwise the current
        ' WindowState is kept.
        If shouldReopenAppMaximized Then Me.WindowState = FormWindowState.Maximized
        Me.Show()
        ' Activate gives the shown window focus so it comes to the front.
        Me.Activate()

        If refresh Then web.Refresh()
    End Sub
End Class
