' Holds state shared between the main form and its embedded web page, and carries out the page's
' actions: trial and key activation, opening web pages and the helper installer, pasting a key,
' and building usage charts. Results go back to the page as script calls queued on the form's web
' view, and trial and key values are written into the app database. Stats work in two steps:
' GetStatsDates stores the range, then SendStatsData takes the top five sites from the browser
' database and the top five files from the app database, sums their seconds per day and sends the
' result as JSON. Failures are logged by WriteError.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports System.IO

Public Class SharedClass
    Public dashboard As String = ""
    ''' <summary>
    ''' Replaced as a whole by GetSettings, and SendStatsData reads the statsEnabled flag from its
    ''' "settings" object.
    ''' </summary>
    Public settings As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()
    Public isPro As Boolean = False
    Public productKey As String = ""
    Public trialExpires As String = ""
    ''' <summary>
    ''' Set elsewhere; SendTime and TrialButton read timeNow, and TrialButton counts the trial from
    ''' it.
    ''' </summary>
    Public timeStart As Date = Nothing
    Public timeNow As Date = Nothing
    ''' <summary>
    ''' Range bounds stored by GetStatsDates as text of whole seconds; SendStatsData parses them
    ''' with Integer.Parse outside any Try, so they must be set first.
    ''' </summary>
    Public statsStartDate As String = ""
    Public statsEndDate As String = ""
    ''' <summary>
    ''' The three connections are only built here; the commands below run on dbBrowser and dbApp,
    ''' and SQLite commands need an open connection.
    ''' </summary>
    Public dbBrowser As New SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-browser.db;Version=3;")
    Public dbService As New SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-service.db;Version=3;")
    Public dbApp As New SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-app.db;Version=3;")

    ''' <summary>
    ''' Gives the local time as comma-separated parts, with the month zero-based: 5 March 2024
    ''' 14:07:09 becomes "2024,2,5,14,7,9".
    ''' </summary>
    Public Function SendTime() As String
        Dim time As Date = timeNow.ToLocalTime()
        Return time.Year.ToString() + "," + (time.Month - 1).ToString() + "," + time.Day.ToString() + "," + time.Hour.ToString() + "," + time.Minute.ToString() + "," + time.Second.ToString()
    End Function
    ''' <summary>
    ''' Starts a pro trial that ends seven days (604800 seconds) after timeNow, measured in Unix
    ''' seconds. It writes the product key and time limit to the settings table, tells the page, and
    ''' then mirrors the same values in the fields and the window title.
    ''' </summary>
    Public Sub TrialButton()
        Dim trialExpires As Integer = (timeNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds + (604800)
        Call New SQLiteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('productKey','000000000000000000000000')", dbApp).ExecuteNonQuery()
        Call New SQLiteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('timeLimit','" + trialExpires.ToString() + "')", dbApp).ExecuteNonQuery()
        ZenriDex.WebView1.QueueScriptCall("CT_upgradeTrial();")
        isPro = True
        productKey = "000000000000000000000000"
        ' Me is needed because the local trialExpires Integer shadows the String field.
        Me.trialExpires = trialExpires.ToString()
        ZenriDex.Text = "ZenriDex Blocker - " + "7" + " day(s) left of pro trial"
    End Sub
    Public Sub UpdateButton()
        Try
            System.Diagnostics.Process.Start("http://vendor.example/support/update/win/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Sub UpgradeButton()
        Try
            System.Diagnostics.Process.Start("https://vendor.example/support/upgrade/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Expects GetStatsDates to have run. redraw is passed on to the page unchanged.
    ''' </summary>
    Public Sub SendStatsData(ByVal redraw As String)
        Dim statsJson As String = "{""data1"": {""No Data"":[]},""data2"":{""No Data"":[]}}"
        ' Shifts both bounds by the local UTC offset in seconds, for example +7200 at UTC+2, so
        ' that days are cut at local midnight.
        Dim startDateInLocal As Integer = Integer.Parse(statsStartDate) + TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalSeconds
        Dim endDateInLocal As Integer = Integer.Parse(statsEndDate) + TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalSeconds
        ' Snaps the start down to a day boundary and moves the end to the last second of its day.
        ' Start 90000 becomes 86400, and end 100000 becomes 172799.
        Dim azStartDate As Integer = startDateInLocal - (startDateInLocal Mod 86400)
        Dim azEndDate As Integer = endDateInLocal - (endDateInLocal Mod 86400) + 86399
        Dim sitesDic As Dictionary(Of String, Dictionary(Of Integer, Integer)) = New Dictionary(Of String, Dictionary(Of Integer, Integer))
        Dim appsDic As Dictionary(Of String, Dictionary(Of Integer, Integer)) = New Dictionary(Of String, Dictionary(Of Integer, Integer))
        ' When stats are disabled, both dictionaries stay empty, so data1 and data2 go out as
        ' empty objects.
        If (StrComp("true", settings("settings").Item("statsEnabled").ToString()) = 0) Then
            Try
                Dim sitesList As String = ""
                ' Picks at most five domains with the highest total seconds in the range. Each
                ' name is also added to sitesList, quoted with its apostrophes doubled, for the IN
                ' clause below.
                Dim sitesReader As SQLiteDataReader = New SQLiteCommand("SELECT domain FROM stats WHERE (date >= " + azStartDate.ToString() + " AND date <= " + azEndDate.ToString() + ") GROUP BY domain ORDER BY SUM(seconds) DESC LIMIT 5", dbBrowser).ExecuteReader()
                While (sitesReader.Read())
                    sitesDic.Add(sitesReader("domain").ToString(), New Dictionary(Of Integer, Integer))
                    sitesList &= ("'" + sitesReader("domain").ToString().Replace("'", "''") + "', ")
                End While
                sitesReader.Close()

                ' When there are no rows, a single "No Data" series is used, so the chart still
                ' gets a zero line for each day.
                If (sitesDic.Count = 0) Then
                    sitesDic.Add("No Data", New Dictionary(Of Integer, Integer))
                    sitesList = "'No Data'"
                End If

                ' Fills every day of the range with 0 for each series, so days without rows still
                ' show as points. Each i is a day start, because azStartDate is on a boundary.
                For i As Integer = azStartDate To azEndDate Step 86400 ' all days
                    For Each domain As KeyValuePair(Of String, Dictionary(Of Integer, Integer)) In sitesDic
                        sitesDic.Item(domain.Key).Add(i, 0)
                    Next
                Next

                ' Removes the trailing separator left by the loop. The "No Data" value has no
                ' separator, so it is unaffected.
                If sitesList.EndsWith(", ") Then sitesList = sitesList.Remove(sitesList.Length - 2, 2)

                Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, domain, seconds FROM stats WHERE (date >= " + azStartDate.ToString + " AND date <= " + azEndDate.ToString() + ") AND domain IN (" + sitesList + ")", dbBrowser).ExecuteReader()
                While (reader.Read())
                    ' Floors each row's date to its day start and adds its seconds to that bucket.
                    ' Item throws if the bucket is not one of the prebuilt day keys, and the Catch
                    ' then logs the error and stops reading the remaining rows.
                    Dim dateAz As Integer = Convert.ToInt32(reader("date").ToString()) - (Convert.ToInt32(reader("date").ToString) Mod 86400)
                    sitesDic.Item(reader("domain").ToString()).Item(dateAz) += Convert.ToInt32(reader("seconds").ToString())
                End While
                reader.Close()
            Catch ex As Exception
                WriteError(ex)
            End Try

            ' Does the same as the site block, but uses the file column of dbApp. It has its own
            ' Try, so a failure in one block does not stop the other.
            Try
                Dim appsList As String = ""
                Dim appsReader As SQLiteDataReader = New SQLiteCommand("SELECT file FROM stats WHERE date >= " + azStartDate.ToString + " AND date <= " + azEndDate.ToString() + " GROUP BY file ORDER BY SUM(seconds) DESC LIMIT 5", dbApp).ExecuteReader()
                While (appsReader.Read())
                    appsDic.Add(appsReader("file").ToString(), New Dictionary(Of Integer, Integer))
                    appsList &= "'" & appsReader("file").ToString.Replace("'", "''") & "', "
                End While
                appsReader.Close()
                If (appsDic.Count = 0) Then
                    appsDic.Add("No Data", New Dictionary(Of Integer, Integer))
                    appsList = "'No Data'"
                End If
                For i As Integer = azStartDate To azEndDate Step 86400 ' all days
                    For Each appName As KeyValuePair(Of String, Dictionary(Of Integer, Integer)) In appsDic
                        appsDic.Item(appName.Key).Add(i, 0)
                    Next
                Next
                ' Strips the trailing comma and space but keeps the closing quote of the last
                ' name.
                If appsList.EndsWith("', ") Then appsList = appsList.Remove(appsList.Length - 2, 2)

                Dim reader As SQLiteDataReader = New SQLiteCommand("SELECT date, file, seconds FROM stats WHERE (date >= " + azStartDate.ToString() + " AND date <= " + azEndDate.ToString() + ") AND file IN (" + appsList + ")", dbApp).ExecuteReader()
                While (reader.Read())
                    Dim dateAz As Integer = Convert.ToInt32(reader("date").ToString()) - (Convert.ToInt32(reader("date").ToString) Mod 86400)
                    appsDic.Item(reader("file").ToString()).Item(dateAz) += Convert.ToInt32(reader("seconds").ToString())
                End While
                reader.Close()
            Catch ex As Exception
                WriteError(ex)
            End Try
        End If

        Dim sitesData2 As String = ""
        ' Builds the series by hand as name:[[ms,minutes],...]. The day key is multiplied by 1000
        ' to give milliseconds, and the seconds are divided by 60. For example, 86400 and 150
        ' seconds give [86400000,2.5]. InvariantCulture keeps the decimal point as "." in every
        ' locale.
        For Each entry In sitesDic
            ' JsonConvert.ToString gives a quoted JSON string. Backslashes are doubled and
            ' apostrophes escaped so the text survives inside the single-quoted script argument
            ' below.
            sitesData2 &= Newtonsoft.Json.JsonConvert.ToString(entry.Key).Replace("\", "\\").Replace("'", "\'") + ":["
            For Each dataDate In entry.Value
                sitesData2 &= "[" + (Double.Parse(dataDate.Key) * 1000).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + (Double.Parse(dataDate.Value) / 60).ToString(System.Globalization.CultureInfo.InvariantCulture) + "],"
            Next
            ' Trim removes the comma left after the last point, and also any commas at the start
            ' of the string.
            sitesData2 = sitesData2.Trim(CChar(",")) + "],"
        Next
        sitesData2 = sitesData2.Trim(CChar(","))
        Dim appsData1 As String = ""
        For Each entry In appsDic
            appsData1 &= Newtonsoft.Json.JsonConvert.ToString(entry.Key).Replace("\", "\\").Replace("'", "\'") + ":["
            For Each dataDate In entry.Value
                appsData1 &= "[" + (Double.Parse(dataDate.Key) * 1000).ToString(System.Globalization.CultureInfo.InvariantCulture) + "," + (Double.Parse(dataDate.Value) / 60).ToString(System.Globalization.CultureInfo.InvariantCulture) + "],"
            Next
            appsData1 = appsData1.Trim(CChar(",")) + "],"
        Next
        appsData1 = appsData1.Trim(CChar(","))

        ' data1 holds the apps and data2 holds the sites.
        statsJson = "{""data1"":{" + appsData1 + "},""data2"":{" + sitesData2 + "}}"
        ZenriDex.WebView1.QueueScriptCall("CT_getStats('" + statsJson + "','" + redraw + "');")
    End Sub
    ''' <summary>
    ''' Asks for confirmation before starting the installer with the browser name and "true". Cancel
    ''' does nothing.
    ''' </summary>
    Public Sub RefreshBrowser(ByVal browser As String)

        If (MsgBox("ZenriDex Blocker will quit the selected browser if it's running. After the extension is installed, the selected browser will open a new window.", MsgBoxStyle.OkCancel, "Just a heads up.") = MsgBoxResult.Ok) Then
            Try
                Dim startInfo As New ProcessStartInfo()
                startInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & "\CTHostInstaller.exe"
                startInfo.Arguments = browser + " true"
                Process.Start(startInfo)
            Catch ex As Exception
                WriteError(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Starts the same installer without asking, this time passing "false" as the second argument.
    ''' </summary>
    Public Sub InstallBrowserExt(ByVal browser As String)

        Try
            Dim startInfo As New ProcessStartInfo()
            startInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & "\CTHostInstaller.exe"
            startInfo.Arguments = browser + " false"
            Process.Start(startInfo)
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Sub InstallChrome()
        Try
            System.Diagnostics.Process.Start("https://www.google.com/chrome/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Public Sub InstallFirefox()
        Try
            System.Diagnostics.Process.Start("https://www.mozilla.org/firefox/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the clipboard text to the page when it contains a run of 24 or of 6 uppercase letters
    ''' or digits anywhere in it. Otherwise, or on any error, the page gets 'error-not-a-key'. The
    ''' text is inserted into the script call as it is.
    ''' </summary>
    Public Sub Paste()
        Try

            Dim fromClipboard As String = Clipboard.GetText.Trim
            If (Regex.IsMatch(fromClipboard, "[A-Z0-9]{24}") = True Or Regex.IsMatch(fromClipboard, "[A-Z0-9]{6}") = True) Then
                ZenriDex.WebView1.QueueScriptCall("CT_upgrade_paste('" + fromClipboard + "');")
            Else
                ZenriDex.WebView1.QueueScriptCall("CT_upgrade_paste('error-not-a-key');")
            End If
        Catch ex As Exception
            ZenriDex.WebView1.QueueScriptCall("CT_upgrade_paste('error-not-a-key');")
            WriteError(ex)
        End Try
    End Sub
    Public Sub GetStatsDates(ByVal startDate As String, ByVal endDate As String)
        statsStartDate = startDate
        statsEndDate = endDate
    End Sub
    ''' <summary>
    ''' Sends only keys of 6 or 24 characters that are letters or digits once upper-cased. The key
    ''' is accepted when the response contains "true". If GetHTML fails, it returns "NULL", so the
    ''' key counts as a fail. The key is stored as typed, not upper-cased, and isPro goes into the
    ''' current table, not the settings table.
    ''' </summary>
    Public Sub CheckCode(ByVal testProductKey As String)
        If ((testProductKey.Length = 24 Or testProductKey.Length = 6) And (IsAlphaNum(testProductKey.ToUpper()) = True)) Then
            'verify key on server
            Try
                Dim result As String = GetHTML("https://vendor.example/activate/activate.php?v=pro&key=" + testProductKey.ToUpper())
                If result.Contains("true") Then
                    Dim keyCommand As New SQLiteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('productKey', @productKey)", dbApp)
                    keyCommand.Parameters.AddWithValue("@productKey", testProductKey)
                    keyCommand.ExecuteNonQuery()
                    Call New SQLiteCommand("INSERT OR REPLACE INTO current (key, value) VALUES ('isPro','true')", dbApp).ExecuteNonQuery()
                    ZenriDex.WebView1.QueueScriptCall("CT_upgrade('pass');")
                    isPro = True
                    ZenriDex.Text = "ZenriDex Blocker Pro"
                    productKey = testProductKey
                Else
                    ZenriDex.WebView1.QueueScriptCall("CT_upgrade('fail');")
                End If

            Catch ex As Exception

            End Try
        Else
            ZenriDex.WebView1.QueueScriptCall("CT_upgrade('fail');")
        End If
    End Sub
    ''' <summary>
    ''' Replaces the whole settings object from the page's JSON. It then recalculates the state
    ''' before sending the dashboard and writing the settings to the database.
    ''' </summary>
    Public Sub GetSettings(ByVal settingsInput As String)
        settings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(settingsInput)
        ZenriDex.CalculateCurrentState(False)
        ZenriDex.SendDashboard()
        ZenriDex.WriteSettingsToDatabase()
    End Sub
    ''' <summary>
    ''' Returns the response body, or the text "NULL" if the request or the read throws.
    ''' </summary>
    Private Function GetHTML(ByVal strPage As String) As String
        Dim myHTML As String = "NULL"
        Try
            Dim Req As System.Net.WebRequest = System.Net.WebRequest.Create(strPage)
            Dim resp As System.Net.WebResponse = Req.GetResponse()
            Dim sr As New System.IO.StreamReader(resp.GetResponseStream())
            myHTML = sr.ReadToEnd()
        Catch e As Exception

        End Try
        Return myHTML
    End Function

    ''' <summary>
    ''' Accepts only the characters A to Z and 0 to 9. An empty string returns True.
    ''' </summary>
    Private Function IsAlphaNum(ByVal code As String) As Boolean
        Const allowedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

        For Each c As Char In code
            If Not allowedChars.Contains(c) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Appends the error to logs\error.log under CommonApplicationData and creates the folder when
    ''' it is missing. When the file is over 1,000,000 bytes, it is overwritten instead of appended,
    ''' which keeps its size bounded. If logging itself fails, the message goes to the console.
    ''' </summary>
    Private Sub WriteError(ByVal e As Exception)
        Dim logFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\logs"
        Dim logFile As String = logFolder & "\error.log"

        Dim append As Boolean = True

        Try
            If Directory.Exists(logFolder) Then
                If File.Exists(logFile) AndAlso (New FileInfo(logFile)).Length > 1000000 Then
                    append = False
                End If

                Using writer As New StreamWriter(logFile, append)
                    writer.WriteLine("App [" & Now.ToString & "]" & vbNewLine & e.ToString)
                End Using
            Else
                Directory.CreateDirectory(logFolder)
                Using writer As New StreamWriter(logFile, append)
                    writer.WriteLine("App [" & Now.ToString & "]" & vbNewLine & e.ToString)
                End Using
            End If
        Catch LogErr As Exception
            Console.WriteLine("App [" & Now.ToString & "]" & vbNewLine & LogErr.ToString)
        End Try
    End Sub
End Class
