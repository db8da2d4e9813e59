Imports Microsoft.Toolkit.Uwp.Notifications
Imports System.Threading
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Security.AccessControl
Imports System.IO

Partial Public Class ZenriDex
    Inherits Form


    ''' <summary>
    ''' Each connection points to its own SQLite file in the ZenriDex folder under the all-users
    ''' application data directory. The connection strings are built when the form is constructed,
    ''' but nothing here opens them.
    ''' </summary>
    Private dbApp As SQLite.SQLiteConnection = New SQLite.SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-app.db;Version=3;")
    Private dbBrowser As SQLite.SQLiteConnection = New SQLite.SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-browser.db;Version=3;")
    Private dbHelper As SQLite.SQLiteConnection = New SQLite.SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-helper.db;Version=3;")
    Private dbService As SQLite.SQLiteConnection = New SQLite.SQLiteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-service.db;Version=3;")


    ''' <summary>
    ''' Logs an exception under a header with the version and local time, followed by the full
    ''' exception text including its stack trace. Once error.log is larger than 1,000,000 bytes, the
    ''' next entry overwrites the file instead of appending, so the log starts again with that one
    ''' entry.
    ''' </summary>
    Private Sub WriteError(ByVal e As Exception)
        Dim errorLogPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\logs"
        Dim errorLogFile As String = errorLogPath + "\error.log"
        Dim shouldAppend As Boolean = True

        Try
            If Directory.Exists(errorLogPath) Then
                If File.Exists(errorLogFile) Then
                    If (New FileInfo(errorLogFile)).Length > 1000000 Then
                        shouldAppend = False
                    End If
                End If
                Using writer As StreamWriter = New StreamWriter(errorLogFile, shouldAppend)
                    writer.WriteLine("ZenriDex Blocker v" & (currentVersion.ToString("0.0#", CultureInfo.InvariantCulture)) & " [" & Now.ToString() & "]" + ControlChars.NewLine + e.ToString())
                End Using
            Else
                ' When the logs folder is missing it is created first; the file cannot exist yet,
                ' so appending and overwriting give the same result.
                Directory.CreateDirectory(errorLogPath)
                Using writer As StreamWriter = New StreamWriter(errorLogFile, shouldAppend)
                    writer.WriteLine("ZenriDex Blocker v" & (currentVersion.ToString("0.0#", CultureInfo.InvariantCulture)) & " [" & Now.ToString() & "]" + ControlChars.NewLine + e.ToString())
                End Using
            End If
        Catch ex As Exception
            ' If logging itself fails, for example because of a permissions error, the original
            ' exception is not written anywhere. Only the logging failure goes to the console, and
            ' nothing is rethrown to the caller.
            Console.WriteLine("ZenriDex Blocker v" & (currentVersion.ToString("0.0#", CultureInfo.InvariantCulture)) & " [" & Now.ToString() & "]" + ControlChars.NewLine + ex.ToString())
        End Try
    End Sub
    Public Sub New()
        ' Runs before InitializeComponent, so its work is done before any designer-created
        ' control, including the web browser, exists.
        AddMaxScriptStatementsKey()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Hides the tray icon, cancels any running command on each connection and then closes it, and
    ''' detaches the theme handler from the static SystemEvents event, which would otherwise keep a
    ''' reference to this form. One Try covers every step, so a failure at any step silently skips
    ''' all the steps after it.
    ''' </summary>
    Private Sub DisposeOpenObjects()
        Try
            tray.Visible = False
            dbApp.Cancel()
            dbBrowser.Cancel()
            dbHelper.Cancel()
            dbService.Cancel()
            dbApp.Close()
            dbBrowser.Close()
            dbHelper.Close()
            dbService.Close()
            RemoveHandler SystemEvents.UserPreferenceChanged, AddressOf ThemeChanged
        Catch ex As Exception
            ' do nothing    
        End Try
    End Sub

    ''' <summary>
    ''' Handles quick-start menu items. The parent item's Name is used as the block id and the
    ''' clicked item's Name as the third argument. Items under "Frozen Turkey", or under a parent
    ''' whose name starts with "Frozen Turkey,", go to QuickStartFrozen only after the user answers
    ''' Yes; answering No does nothing.
    ''' </summary>
    Private Sub QuickStartParseFromMenu(sender As Object, e As EventArgs)
        Try
            Dim selected As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            ' A top-level item has no OwnerItem, so reading its Name throws here, and the Catch
            ' below logs the error.
            Dim parentId As String = selected.OwnerItem.Name

            If parentId = "Frozen Turkey" OrElse parentId.StartsWith("Frozen Turkey,") Then
                If MsgBox("Are you sure you want to " & selected.Text & "?", vbYesNo, "Device Block Confirmation") = MsgBoxResult.Yes Then
                    QuickStartFrozen("menu", parentId, selected.Name, Nothing)
                End If
            Else
                QuickStart("menu", parentId, selected.Name, Nothing)
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the comma-separated value, sets field 4 to "none" and fields 5 through 10 to "0",
    ''' keeps every other field, and joins the fields back with commas. The input needs at least 11
    ''' fields; a shorter one throws IndexOutOfRangeException, which QuickStart's Catch logs.
    ''' Example: "delay,a,b,c,d,1,2,3,4,5,6,e" becomes "delay,a,b,c,none,0,0,0,0,0,0,e".
    ''' </summary>
    Private Function ZeroDate(ByVal input As String) As String
        Dim pieces As String() = Tools.Split(input, {","})
        pieces(4) = "none"
        pieces(5) = "0"
        pieces(6) = "0"
        pieces(7) = "0"
        pieces(8) = "0"
        pieces(9) = "0"
        pieces(10) = "0"

        Return String.Join(",", pieces)
    End Function

    ''' <summary>
    ''' Starts a block immediately and saves it. sender picks the lock kind: "command" and "menu"
    ''' read lockDuration as minutes, "command-password" as the password, and "command-random" as
    ''' the random-text length. Every branch enables the block, records a start time, resets pending
    ''' breaks with ZeroDate, saves the settings and messages the service. Any other sender value
    ''' changes nothing.
    ''' </summary>
    Private Sub QuickStart(sender As String, blockId As String, lockDuration As String, Optional targetStartTime As String = Nothing)
        Try
            If sender = "command" OrElse sender = "menu" Then
                ' Parsing happens before any setting is changed, so a non-numeric lockDuration
                ' throws here and leaves the block untouched; the error is only logged.
                Dim numMinutes As Integer = Integer.Parse(lockDuration)
                ' Seconds are dropped so the lock ends on a whole minute. At 14:37:45 with
                ' lockDuration "90", currentTime is 14:37:00 and lockEnding is 16:07:00.
                Dim currentTime As New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                Dim lockEnding As DateTime = currentTime.AddMinutes(numMinutes)
                Dim actionPhrase As String = ""

                settings.Blocks(blockId).Enabled = "true"

                ' A block started now is no longer waiting on a timed autostart, so any "time,"
                ' autostart is cleared; other autostart values stay.
                If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                    settings.Blocks(blockId).Autostart = "none"
                End If

                ' A caller may pass its own start value; the menu handler always passes Nothing.
                ' The value built from Now holds year, month, day, hour and minute, unpadded and
                ' in invariant culture.
                If targetStartTime = vbNullString Then
                    settings.Blocks(blockId).StartTime = Now.Year.ToString(CultureInfo.InvariantCulture) + "," + Now.Month.ToString(CultureInfo.InvariantCulture) + "," + Now.Day.ToString(CultureInfo.InvariantCulture) + "," + Now.Hour.ToString(CultureInfo.InvariantCulture) + "," + Now.Minute.ToString(CultureInfo.InvariantCulture)
                Else
                    settings.Blocks(blockId).StartTime = targetStartTime
                End If

                ' Only breaks of the "randomText," and "delay," kinds are reset, both on the block
                ' and on each of its schedules; other break values are left as they are.
                If settings.Blocks(blockId).Break.StartsWith("randomText,") OrElse settings.Blocks(blockId).Break.StartsWith("delay,") Then
                    settings.Blocks(blockId).Break = ZeroDate(settings.Blocks(blockId).Break)
                End If

                For Each s As Schedule In settings.Blocks(blockId).Schedule
                    If s.Break.StartsWith("randomText,") OrElse s.Break.StartsWith("delay,") Then
                        s.Break = ZeroDate(s.Break)
                    End If
                Next

                If numMinutes = -1 Then ' this is a little hack because numMinutes should never be negative...
                    ' With -1 the current lock is kept, except that a delay lock has every
                    ' "unlocked" in its string replaced with "none".
                    If settings.Blocks(blockId).Lock.StartsWith("delay,") Then
                        settings.Blocks(blockId).Lock = settings.Blocks(blockId).Lock.Replace("unlocked", "none")
                    End If
                    actionPhrase = """" & blockId & """ is now being blocked as-is."
                ElseIf numMinutes = 0 Then
                    ' A scheduled block becomes continuous so that it blocks right away. Its break
                    ' is dropped, and a "schedule" autostart is cleared because the block is no
                    ' longer of the scheduled type.
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        settings.Blocks(blockId).Break = "none"
                        settings.Blocks(blockId).Type = "continuous"
                        If settings.Blocks(blockId).Autostart = "schedule" Then
                            settings.Blocks(blockId).Autostart = "none"
                        End If
                    End If
                    ' Zero minutes means the block runs with no lock at all.
                    settings.Blocks(blockId).Lock = "none"
                    actionPhrase = """" & blockId & """ is now being blocked."
                Else
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        settings.Blocks(blockId).Break = "none"
                        settings.Blocks(blockId).Type = "continuous"
                        If settings.Blocks(blockId).Autostart = "schedule" Then
                            settings.Blocks(blockId).Autostart = "none"
                        End If
                    End If
                    ' The lock holds the end time as year,month,day,hour,minute, unpadded, so the
                    ' example above gives an hour of 16 and a minute of 7.
                    settings.Blocks(blockId).Lock = lockEnding.Year.ToString(CultureInfo.InvariantCulture) + "," + lockEnding.Month.ToString(CultureInfo.InvariantCulture) + "," + lockEnding.Day.ToString(CultureInfo.InvariantCulture) + "," + lockEnding.Hour.ToString(CultureInfo.InvariantCulture) + "," + lockEnding.Minute.ToString(CultureInfo.InvariantCulture)
                    actionPhrase = """" & blockId & """ is now being blocked for " & lockDuration & " minutes."
                End If

                ' The settings are written to the database before the service is told to reload,
                ' so the service is notified only after the new values are stored.
                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()
                ' Only the menu path pushes the current settings to the embedded web page and
                ' shows a notification; the command paths update silently.
                If sender = "menu" Then
                    web.Document.InvokeScript("ForceSettingsUpdate", New Object() {SendSettings()})
                    ShowNotification("Your block started!", actionPhrase)
                End If
            ElseIf sender = "command-password" Then
                Dim currentTime As New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                settings.Blocks(blockId).Enabled = "true"

                If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                    settings.Blocks(blockId).Autostart = "none"
                End If

                settings.Blocks(blockId).StartTime = Now.Year.ToString(CultureInfo.InvariantCulture) + "," + Now.Month.ToString(CultureInfo.InvariantCulture) + "," + Now.Day.ToString(CultureInfo.InvariantCulture) + "," + Now.Hour.ToString(CultureInfo.InvariantCulture) + "," + Now.Minute.ToString(CultureInfo.InvariantCulture)

                If settings.Blocks(blockId).Break.StartsWith("randomText,") OrElse settings.Blocks(blockId).Break.StartsWith("delay,") Then
                    settings.Blocks(blockId).Break = ZeroDate(settings.Blocks(blockId).Break)
                End If

                For Each s As Schedule In settings.Blocks(blockId).Schedule
                    If s.Break.StartsWith("randomText,") OrElse s.Break.StartsWith("delay,") Then
                        s.Break = ZeroDate(s.Break)
                    End If
                Next

                ' Scheduled blocks are converted to continuous ones the same way as in the timed
                ' branch, whatever lock follows.
                If settings.Blocks(blockId).Type = "scheduled" Then
                    settings.Blocks(blockId).Break = "none"
                    settings.Blocks(blockId).Type = "continuous"
                    If settings.Blocks(blockId).Autostart = "schedule" Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                End If

                ' lockDuration is stored as the block's password and replaces any earlier lock.
                settings.Blocks(blockId).Lock = "password"
                settings.Blocks(blockId).Password = lockDuration

                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()
            ElseIf sender = "command-random" Then
                Dim currentTime As New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)

                settings.Blocks(blockId).Enabled = "true"

                If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                    settings.Blocks(blockId).Autostart = "none"
                End If

                settings.Blocks(blockId).StartTime = Now.Year.ToString(CultureInfo.InvariantCulture) + "," + Now.Month.ToString(CultureInfo.InvariantCulture) + "," + Now.Day.ToString(CultureInfo.InvariantCulture) + "," + Now.Hour.ToString(CultureInfo.InvariantCulture) + "," + Now.Minute.ToString(CultureInfo.InvariantCulture)

                If settings.Blocks(blockId).Break.StartsWith("randomText,") OrElse settings.Blocks(blockId).Break.StartsWith("delay,") Then
                    settings.Blocks(blockId).Break = ZeroDate(settings.Blocks(blockId).Break)
                End If

                For Each s As Schedule In settings.Blocks(blockId).Schedule
                    If s.Break.StartsWith("randomText,") OrElse s.Break.StartsWith("delay,") Then
                        s.Break = ZeroDate(s.Break)
                    End If
                Next

                If settings.Blocks(blockId).Type = "scheduled" Then
                    settings.Blocks(blockId).Break = "none"
                    settings.Blocks(blockId).Type = "continuous"
                    If settings.Blocks(blockId).Autostart = "schedule" Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                End If

                ' RandomTextLength receives lockDuration as given; this branch does not parse or
                ' check it.
                settings.Blocks(blockId).Lock = "randomText"
                settings.Blocks(blockId).RandomTextLength = lockDuration

                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()
            End If

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub


End Class
