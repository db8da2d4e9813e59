' Runs the main form of the blocker, which starts hidden, prepares four SQLite connections under
' the common application data folder, runs a fixed chain of setup calls and loads a local HTML
' page whose script can call back into the form. QuickStart is the shared path for starting a
' block at once, whether from a tray menu item (through QuickStartParseFromMenu) or from a
' command. It changes the block's entry in the in-memory settings, then calls
' WriteSettingsToDatabase and PipeSettingsReloadMessage in that order. Exceptions in these paths
' are caught and passed to WriteError, which keeps a size-capped log file. DisposeOpenObjects
' releases the tray icon, the connections and the static event subscription.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.IO
Imports Newtonsoft.Json
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.Threading
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.IO.Pipes
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports Microsoft.Toolkit.Uwp.Notifications
Imports System.Media
Imports Windows.UI.Notifications
Imports Windows.Data.Xml.Dom
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.IO.Compression
Imports Microsoft.Data.Sqlite
Imports FileIO = Microsoft.VisualBasic.FileIO
Imports System.Drawing.Text

Partial Public Class ZenriDex
    Inherits Form

    'GLOBAL VARIABLES
    Dim appAllowedToShow = False

    ''' <summary>
    ''' Each connection points at its own file in the same ZenriDex folder; constructing the object
    ''' does not open the file, and DisposeOpenObjects closes all four on shutdown.
    ''' </summary>
    Dim dbApp As New SqliteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-app.db")
    Dim dbBrowser As New SqliteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-browser.db")
    Dim dbHelper As New SqliteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-helper.db")
    Dim dbService As New SqliteConnection("Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\data-service.db")

    Dim statusMenuDelay As Integer = 500

    ''' <summary>
    ''' Logs an exception with a version and timestamp header and never throws; if logging itself
    ''' fails, the failure is written to the console instead.
    ''' </summary>
    Private Sub WriteError(e As Exception)
        Dim logDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\ZenriDex\logs"
        Dim path As String = logDir + "\error.log"
        Dim append = True

        Try
            If (Directory.Exists(logDir)) Then
                ' Size cap: once error.log grows past 1,000,000 bytes, the next entry overwrites
                ' the file instead of appending, so the log restarts small rather than growing
                ' forever.
                If (File.Exists(path) AndAlso (New FileInfo(path)).Length > 1000000) Then append = False

                ' The version uses format "0.0#" with invariant culture, so 3 prints as "3.0" and
                ' 2.45 as "2.45"; CR LF then separates the header from the exception's full text.
                Using streamWriter As StreamWriter = New StreamWriter(path, append)
                    streamWriter.WriteLine("ZenriDex Blocker v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & " [" & DateAndTime.Now.ToString() & "]" & Chr(13) & Chr(10) & e.ToString())
                End Using

            Else
                ' With the folder just created the file cannot exist yet, so append mode simply
                ' creates it.
                Directory.CreateDirectory(logDir)
                Using streamWriter As StreamWriter = New StreamWriter(path, append)
                    streamWriter.WriteLine("ZenriDex Blocker v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & " [" & DateAndTime.Now.ToString() & "]" & Chr(13) & Chr(10) & e.ToString())
                End Using
            End If
        Catch ex As Exception
            Console.WriteLine("ZenriDex Blocker v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & " [" & DateAndTime.Now.ToString() & "]" & Chr(13) & Chr(10) & ex.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Keeps the form hidden on its first show, before a window handle exists, unless
    ''' appAllowedToShow is set; once the handle exists every visibility request passes through
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If (Not appAllowedToShow AndAlso Not Me.IsHandleCreated) Then
            value = False
            MyBase.SetVisibleCore(value)
        Else
            MyBase.SetVisibleCore(value)
        End If
    End Sub

    'dispose of anything that might prevent the program from closing
    Private Sub DisposeOpenObjects()
        ' Hiding the tray icon before exit stops it lingering in the notification area; any error
        ' here is swallowed so shutdown is not blocked.
        Try
            tray.Visible = False
            dbApp.Close()
            dbBrowser.Close()
            dbHelper.Close()
            dbService.Close()

            ' SystemEvents is static and holds a reference to this handler, so the subscription
            ' made in the constructor has to be removed here.
            RemoveHandler SystemEvents.UserPreferenceChanged, AddressOf ThemeChanged
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Setup runs in this fixed sequence during construction: the databases are opened before
    ''' settings are loaded and command-line arguments handled, and the allowance calculation runs
    ''' once before its timer starts.
    ''' </summary>
    Public Sub New()

        AddMaxScriptStatementsKey()

        ' This call is required by the designer.
        InitializeComponent()

        EnsureNotWaitingOnFirstLaunch()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler SystemEvents.UserPreferenceChanged, AddressOf ThemeChanged
        SetTaskbarIcon()
        CheckVersions()
        CheckJSEnabled()
        GetZoom()
        OpenDatabases()
        LoadSettings()
        HandleCommandLineArguments(Environment.GetCommandLineArgs(), False)
        SetAdditionalUpdate()
        SetAdditionalWin10()
        SetAdditionalUsers()
        SetWindowTitle()
        CalculateAllowances()
        calculateAllowancesTimer.Start()

        ' The status label fills the status form; the SizeAll cursor and the mouse down, move and
        ' up handlers let the user drag the form by its text, and UseMnemonic False shows an
        ' ampersand literally instead of as an access-key marker.
        statusFormLabel = New DoubleBufferedLabel With {
            .Cursor = Cursors.SizeAll,
            .UseMnemonic = False,
            .Text = statusFormText,
            .Font = statusFormFont,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft
        }
        ' Hovering pauses the status form's timer and leaving restarts it, so the form stays while
        ' the pointer is over it.
        AddHandler statusFormLabel.MouseEnter, AddressOf PauseStatusFormTimer
        AddHandler statusFormLabel.MouseLeave, AddressOf StartStatusFormTimer
        AddHandler statusFormLabel.MouseDown, AddressOf StatusLabelMouseDown
        AddHandler statusFormLabel.MouseMove, AddressOf StatusLabelMove
        AddHandler statusFormLabel.MouseUp, AddressOf StatusLabelMouseUp
        statusForm.Controls.Add(statusFormLabel)

        ' The close glyph starts hidden and is anchored top-right so it stays in that corner when
        ' the form resizes.
        statusFormClose = New DoubleBufferedLabel With {
            .Visible = False,
            .AutoSize = True,
            .Cursor = Cursors.Hand,
            .Text = "✖",
            .Font = statusFormFont,
            .TextAlign = ContentAlignment.TopRight,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler statusFormClose.MouseClick, AddressOf StatusCloseMouseClick
        statusForm.Controls.Add(statusFormClose)

        ' Script errors are suppressed so no error dialogs pop up, and ObjectForScripting exposes
        ' this form's public members to page script through window.external.
        web.ScriptErrorsSuppressed = True
        web.ObjectForScripting = Me
        ' The page is loaded from a web folder beside the entry assembly, not from the current
        ' working directory.
        web.Navigate(Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location) + "\web\index.html")
        ' Called last, after every other setup step and after navigation has started.
        My.Application.SignalFirstInstanceLoaded()
    End Sub

    ''' <summary>
    ''' Menu items are nested under a parent item: the parent's Name is used as the block id and the
    ''' clicked item's Name is passed on as the duration string.
    ''' </summary>
    Private Sub QuickStartParseFromMenu(sender As Object, e As EventArgs)
        Try
            Dim menuItem = CType(sender, ToolStripMenuItem)
            Dim parentId = menuItem.OwnerItem.Name
            ' Parents named exactly "Frozen Turkey" or starting with "Frozen Turkey," go to
            ' QuickStartFrozen, but only after the user answers Yes to the confirmation box; a No
            ' answer does nothing.
            If parentId = "Frozen Turkey" OrElse parentId.StartsWith("Frozen Turkey,") Then
                If MsgBox("Are you sure you want to " + menuItem.Text + "?", MsgBoxStyle.YesNo, "Device Block Confirmation") = MsgBoxResult.Yes Then QuickStartFrozen("menu", parentId, menuItem.Name, Nothing)
            Else
                QuickStart("menu", parentId, menuItem.Name)
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps fields 0–3 of a comma-separated break value and resets fields 4 to 10 to "none" and
    ''' zeros; the value must split into at least 11 fields, otherwise indexing throws and the
    ''' caller's catch logs it.
    ''' </summary>
    Private Function ZeroDate(input As String) As String
        Dim pieces = Tools.Split(input, ",")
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
    ''' The sender string picks the mode: "command" and "menu" treat lockDuration as minutes,
    ''' "command-password" as the password and "command-random" as the random-text length; any other
    ''' sender changes nothing.
    ''' </summary>
    Private Sub QuickStart(sender As String, blockId As String, lockDuration As String, Optional targetStartTime As String = Nothing)
        Try
            If sender = "command" OrElse sender = "menu" Then

                'add 'default stuff' if there's no start time or the block is disabled
                Dim lockDurationInt As Integer = Integer.Parse(lockDuration)
                ' Seconds are dropped, so at 14:37:52 the start is 14:37:00 and a 90-minute
                ' duration ends at 16:07:00.
                Dim blockStartTime As DateTime = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, 0)
                Dim blockEndTime As DateTime = blockStartTime.AddMinutes(lockDurationInt)
                Dim actionPhrase As String = ""

                ' In VB a string compared with Nothing also matches "", so an empty
                ' targetStartTime takes this branch too; an existing start time is kept only when
                ' the block is already enabled.
                If targetStartTime = Nothing Then
                    If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                        settings.Blocks(blockId).StartTime = (DateAndTime.Now.Year).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Month).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Day).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Hour).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Minute).ToString(CultureInfo.InvariantCulture)
                    End If
                Else
                    settings.Blocks(blockId).StartTime = targetStartTime
                End If
                settings.Blocks(blockId).Enabled = "true"
                ' A manual start replaces a time-based autostart, so "time,..." values are cleared
                ' to "none".
                If settings.Blocks(blockId).Autostart.StartsWith("time,") Then settings.Blocks(blockId).Autostart = "none"

                'zeros dates in the break
                If settings.Blocks(blockId).Break.StartsWith("randomText,") OrElse settings.Blocks(blockId).Break.StartsWith("delay,") Then
                    ' Only break values starting with "randomText," or "delay," have their date
                    ' fields reset; the same reset is applied to every schedule entry below.
                    settings.Blocks(blockId).Break = ZeroDate(settings.Blocks(blockId).Break)
                End If

                'zeros dates in the schedule breaks
                For Each sched In settings.Blocks(blockId).Schedule
                    If sched.Break.StartsWith("randomText,") OrElse sched.Break.StartsWith("delay,") Then
                        sched.Break = ZeroDate(sched.Break)
                    End If
                Next


                ' -1 keeps the current lock; for a "delay," lock every occurrence of the text
                ' "unlocked" is replaced with "none".
                If lockDurationInt = -1 Then 'no change in lock duration
                    If settings.Blocks(blockId).Lock.StartsWith("delay,") Then settings.Blocks(blockId).Lock = settings.Blocks(blockId).Lock.Replace("unlocked", "none")
                    actionPhrase = """" + blockId + """ is now being blocked as-is."
                ElseIf lockDurationInt = 0 Then
                    ' A start with 0 or more minutes turns a scheduled block into a continuous
                    ' one, dropping its break and any schedule-based autostart.
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        settings.Blocks(blockId).Break = "none"
                        settings.Blocks(blockId).Type = "continuous"
                        If settings.Blocks(blockId).Autostart = "schedule" Then settings.Blocks(blockId).Autostart = "none"
                    End If
                    settings.Blocks(blockId).Lock = "none"
                    actionPhrase = """" + blockId + """ is now being blocked."
                Else
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        settings.Blocks(blockId).Break = "none"
                        settings.Blocks(blockId).Type = "continuous"
                        If settings.Blocks(blockId).Autostart = "schedule" Then settings.Blocks(blockId).Autostart = "none"
                    End If
                    ' The lock value is the end time as year,month,day,hour,minute in invariant
                    ' culture with no zero padding, so an end at 16:07 ends in ",16,7".
                    settings.Blocks(blockId).Lock = (blockEndTime.Year).ToString(CultureInfo.InvariantCulture) + "," + (blockEndTime.Month).ToString(CultureInfo.InvariantCulture) + "," + (blockEndTime.Day).ToString(CultureInfo.InvariantCulture) + "," + (blockEndTime.Hour).ToString(CultureInfo.InvariantCulture) + "," + (blockEndTime.Minute).ToString(CultureInfo.InvariantCulture)
                    actionPhrase = """" + blockId + """ is now being blocked for " + lockDuration + " minutes."
                End If


                ' All edits so far touch only the in-memory settings; they take effect only once
                ' written to the database and the reload message is sent.
                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()

                ' Only menu starts refresh the web page with the new settings and show a
                ' notification; command starts are silent.
                If sender = "menu" Then
                    web.Document.InvokeScript("ForceSettingsUpdate", New Object() {SendSettings()})
                    ShowNotification("Your block started!", actionPhrase)
                End If

            ElseIf sender = "command-password" Then

                'add 'default stuff' if there's no start time or the block is disabled 
                Dim blockStartTime As DateTime = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, 0)
                ' The password mode repeats the shared start steps, then always converts a
                ' scheduled block to continuous, since there is no duration to decide on.
                If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                    settings.Blocks(blockId).StartTime = (DateAndTime.Now.Year).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Month).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Day).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Hour).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Minute).ToString(CultureInfo.InvariantCulture)
                End If
                settings.Blocks(blockId).Enabled = "true"
                If settings.Blocks(blockId).Autostart.StartsWith("time,") Then settings.Blocks(blockId).Autostart = "none"

                'zeros dates in the break
                If settings.Blocks(blockId).Break.StartsWith("randomText,") OrElse settings.Blocks(blockId).Break.StartsWith("delay,") Then
                    settings.Blocks(blockId).Break = ZeroDate(settings.Blocks(blockId).Break)
                End If

                'zeros dates in the schedule breaks
                For Each sched In settings.Blocks(blockId).Schedule
                    If sched.Break.StartsWith("randomText,") OrElse sched.Break.StartsWith("delay,") Then
                        sched.Break = ZeroDate(sched.Break)
                    End If
                Next

                If settings.Blocks(blockId).Type = "scheduled" Then
                    settings.Blocks(blockId).Break = "none"
                    settings.Blocks(blockId).Type = "continuous"
                    If settings.Blocks(blockId).Autostart = "schedule" Then settings.Blocks(blockId).Autostart = "none"
                End If
                ' lockDuration carries the password text in this mode and is stored unparsed.
                settings.Blocks(blockId).Lock = "password"
                settings.Blocks(blockId).Password = lockDuration
                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()

            ElseIf sender = "command-random" Then

                'add 'default stuff' if there's no start time or the block is disabled 
                Dim blockStartTime As DateTime = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, 0)
                If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                    settings.Blocks(blockId).StartTime = (DateAndTime.Now.Year).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Month).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Day).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Hour).ToString(CultureInfo.InvariantCulture) + "," + (DateAndTime.Now.Minute).ToString(CultureInfo.InvariantCulture)
                End If
                settings.Blocks(blockId).Enabled = "true"
                If settings.Blocks(blockId).Autostart.StartsWith("time,") Then settings.Blocks(blockId).Autostart = "none"

                'zeros dates in the break
                If settings.Blocks(blockId).Break.StartsWith("randomText,") OrElse settings.Blocks(blockId).Break.StartsWith("delay,") Then
                    settings.Blocks(blockId).Break = ZeroDate(settings.Blocks(blockId).Break)
                End If

                'zeros dates in the schedule breaks
                For Each sched In settings.Blocks(blockId).Schedule
                    If sched.Break.StartsWith("randomText,") OrElse sched.Break.StartsWith("delay,") Then
                        sched.Break = ZeroDate(sched.Break)
                    End If
                Next

                If settings.Blocks(blockId).Type = "scheduled" Then

                    settings.Blocks(blockId).Break = "none"
                    settings.Blocks(blockId).Type = "continuous"
                    If settings.Blocks(blockId).Autostart = "schedule" Then settings.Blocks(blockId).Autostart = "none"
                End If

                ' lockDuration carries the random-text length here, stored as the given string
                ' without parsing.
                settings.Blocks(blockId).Lock = "randomText"
                settings.Blocks(blockId).RandomTextLength = lockDuration
                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()

            End If
        Catch ex As Exception
            ' An unknown block id, a non-numeric duration or a malformed break value all end here;
            ' settings edits already made stay in memory but are not written.
            WriteError(ex)
        End Try
    End Sub

End Class
