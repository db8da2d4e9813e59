' Starts or reconfigures a block in the shared settings when a command or the tray menu asks for
' it, then saves the settings and calls PipeSettingsReloadMessage. The rest drives a small status
' popup tied to the tray icon. Hovering the tray places it and shows it after a delay, new text
' resizes and re-themes it, and dragging pins it open. The close button hides it, and opening the
' tray menu hides it too unless it has been dragged. The flags statusFormDisplayed,
' statusFormDragged, trayMenuOpened and isDragging are shared by these handlers and decide which
' events may show, move or hide the popup.
Imports System.IO.Pipes
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Newtonsoft.Json
Imports HelperFunctions
Imports System.Runtime.InteropServices

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Quick start frozen turkey for specified amount of minutes
    ''' </summary>
    Private Sub QuickStartFrozen(sender As String, blockId As String, lockDuration As String, Optional targetStartTime As String = Nothing)
        ' Any exception, such as lockDuration failing Integer.Parse, goes to WriteError, and
        ' nothing after the failing step runs, so the settings are not saved.
        Try
            ' For "command" and "menu", lockDuration is a number of minutes: -1 blocks as-is, 0
            ' starts a scheduled block, and a positive value sets a timer. Any sender value other
            ' than the three handled here does nothing.
            If sender = "command" OrElse sender = "menu" Then
                Dim durationMinutes As Integer = Integer.Parse(lockDuration)
                ' The current time is cut to the whole minute, so endTime falls on a minute
                ' boundary that fits the stored "year,month,day,hour,minute" strings, which hold
                ' no seconds. For example, 14:37:52 plus 30 minutes gives an end of 15:07.
                Dim start As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                Dim endTime As DateTime = start.AddMinutes(durationMinutes)
                Dim message As String = ""
                Dim cleanBlockId = blockId
                ' Removing 14 characters strips exactly the "Frozen Turkey," prefix, so "Frozen
                ' Turkey,Work" shows as "Work". This only affects the message, and settings are
                ' still looked up by the full blockId.
                If cleanBlockId.StartsWith("Frozen Turkey,") Then
                    cleanBlockId = cleanBlockId.Remove(0, 14)
                End If
                If durationMinutes = -1 Then
                    'start frozen turkey as-is
                    If targetStartTime = Nothing Then
                        ' An existing StartTime is kept while the block is already enabled, so
                        ' starting a running block again does not move its start. A new value is
                        ' written without zero padding, so 9:07 ends in ",9,7".
                        If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                            settings.Blocks(blockId).StartTime = Now.Year.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                    Else
                        settings.Blocks(blockId).StartTime = targetStartTime
                    End If
                    settings.Blocks(blockId).Enabled = "true"
                    ' A time-based autostart is cleared because the block is starting now.
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    ' For delay locks, "unlocked" inside the lock value becomes "none". Other lock
                    ' kinds are left as they are.
                    If settings.Blocks(blockId).Lock.StartsWith("delay,") Then
                        settings.Blocks(blockId).Lock = settings.Blocks(blockId).Lock.Replace("unlocked", "none")
                    End If
                    message = """" & cleanBlockId & """ is now being blocked as-is."
                ElseIf durationMinutes = 0 Then
                    ' A duration of 0 changes only scheduled blocks. For other types the message
                    ' stays empty, but the settings are still written and the menu path still
                    ' shows a notification.
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        If targetStartTime = Nothing Then
                            If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                                settings.Blocks(blockId).StartTime = Now.Year.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(Globalization.CultureInfo.InvariantCulture)
                            End If
                        Else
                            settings.Blocks(blockId).StartTime = targetStartTime
                        End If
                        settings.Blocks(blockId).Enabled = "true"
                        If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                            settings.Blocks(blockId).Autostart = "none"
                        End If
                        ' Any lock is dropped, so this start can be ended freely.
                        settings.Blocks(blockId).Lock = "none"
                        message = """" & cleanBlockId & """ is now being blocked."
                    End If
                Else
                    If targetStartTime = Nothing Then
                        If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                            settings.Blocks(blockId).StartTime = Now.Year.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                    Else
                        settings.Blocks(blockId).StartTime = targetStartTime
                    End If
                    settings.Blocks(blockId).Enabled = "true"
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    ' A scheduled block becomes continuous so that the timer alone decides when it
                    ' ends. Its break and any schedule-based autostart are cleared because they
                    ' have no meaning for a continuous block.
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        'convert scheduled to continuous
                        settings.Blocks(blockId).Break = "none"
                        settings.Blocks(blockId).Type = "continuous"
                        If settings.Blocks(blockId).Autostart = "schedule" Then
                            settings.Blocks(blockId).Autostart = "none"
                        End If
                    End If
                    ' The end time is stored in the same comma format; a 30-minute start at 14:37
                    ' stores an hour of 15 and a minute of 7.
                    settings.Blocks(blockId).Timer = endTime.Year.ToString(Globalization.CultureInfo.InvariantCulture) & "," & endTime.Month.ToString(Globalization.CultureInfo.InvariantCulture) & "," & endTime.Day.ToString(Globalization.CultureInfo.InvariantCulture) & "," & endTime.Hour.ToString(Globalization.CultureInfo.InvariantCulture) & "," & endTime.Minute.ToString(Globalization.CultureInfo.InvariantCulture)
                    message = """" & cleanBlockId & """ is now active for " & lockDuration & " minutes."
                End If
                ' The settings are saved before the reload call, so whatever reloads them reads
                ' the new state.
                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()
                ' Only the menu path refreshes the web view and shows a notification; command
                ' callers get neither.
                If sender = "menu" Then
                    web.Document.InvokeScript("ForceSettingsUpdate", {SendSettings()})
                    ShowNotification("Your device block started!", message)
                End If
            ElseIf sender = "command-password" Then
                Dim currentTime As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                If settings.Blocks(blockId).Type = "scheduled" Then
                    If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                        settings.Blocks(blockId).StartTime = Now.Year.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(Globalization.CultureInfo.InvariantCulture)
                    End If
                    settings.Blocks(blockId).Enabled = "true"
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    settings.Blocks(blockId).Break = "none"
                    ' Each schedule entry whose break is a randomText or delay break is passed
                    ' through ZeroDate; other breaks are kept as they are.
                    For Each blockSchedule As Schedule In settings.Blocks(blockId).Schedule
                        If blockSchedule.Break.StartsWith("randomText,") OrElse blockSchedule.Break.StartsWith("delay,") Then
                            blockSchedule.Break = ZeroDate(blockSchedule.Break)
                        End If
                    Next
                    settings.Blocks(blockId).Lock = "password"
                    settings.Blocks(blockId).Password = lockDuration
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            ElseIf sender = "command-random" Then
                Dim currentTime As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                If settings.Blocks(blockId).Type = "scheduled" Then
                    If settings.Blocks(blockId).StartTime = "" OrElse settings.Blocks(blockId).Enabled = "false" Then
                        settings.Blocks(blockId).StartTime = Now.Year.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(Globalization.CultureInfo.InvariantCulture)
                    End If
                    settings.Blocks(blockId).Enabled = "true"
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    settings.Blocks(blockId).Break = "none"
                    For Each blockSchedule As Schedule In settings.Blocks(blockId).Schedule
                        If blockSchedule.Break.StartsWith("randomText,") OrElse blockSchedule.Break.StartsWith("delay,") Then
                            blockSchedule.Break = ZeroDate(blockSchedule.Break)
                        End If
                    Next
                    settings.Blocks(blockId).Lock = "randomText"
                    settings.Blocks(blockId).RandomTextLength = lockDuration
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub
    Private Sub tray_MouseMove(sender As Object, e As MouseEventArgs) Handles tray.MouseMove
        Try
            ' The popup is handled only once settings are loaded, while it is not already shown
            ' and while the tray menu is closed.
            If Not settings Is Nothing AndAlso Not statusFormDisplayed AndAlso Not trayMenuOpened Then
                ' The popup is allowed when there is no password, or when strict mode is not
                ' "true" and its comma list lacks "overview". Otherwise the tray only shows plain
                ' tooltip text.
                If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, {","}).Contains("overview")) Then
                    TrayHelper.RemoveTooltip(tray)
                    ' The first move after this flag is set is ignored, and the flag is cleared.
                    If ignoreFirstStatusMouseMove Then
                        ignoreFirstStatusMouseMove = False
                    Else
                        initialStatusFormCursorPosition = Cursor.Position
                        ' Centers the popup over the cursor, 25 pixels above its top; a
                        ' 200-pixel-wide popup with the cursor at x 1000 lands at x 900.
                        statusForm.Location = New Point(initialStatusFormCursorPosition.X - statusForm.Width \ 2, initialStatusFormCursorPosition.Y - statusForm.Height - 25)
                        If statusForm.Visible = False And statusFormLoading = False Then
                            ' The delayed show starts only when the popup is hidden and not
                            ' already loading, so repeated moves do not queue more shows.
                            showStatusAfterDelayTask = ShowStatusAfterDelay(statusMenuDelay)
                        End If
                    End If
                Else
                    tray.Text = "ZenriDex Blocker"
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub GetTrayText(text As String)
        ' Text is measured with statusFormFont, and the form is resized only when the size differs
        ' from the last one applied.
        Dim statusFormSize As Size = TextRenderer.MeasureText(text, statusFormFont)
        If statusFormSize <> lastStatusFormSize Then
            statusForm.Size = statusFormSize
            lastStatusFormSize = statusFormSize
        End If
        statusFormLabel.Text = text
        ' Recomputed on each call because the width can change; this keeps the close button 2
        ' pixels from the right edge and 5 from the top.
        statusFormClose.Location = New Point(statusForm.ClientSize.Width - statusFormClose.Width - 2, 5)
        Dim currentTheme As String = settings.Options.Theme
        ' "system" is resolved to lastTheme before comparing.
        If currentTheme = "system" Then
            currentTheme = lastTheme
        End If
        ' Colors are set only when the resolved theme changes. Any theme other than "dark" gets
        ' the light colors.
        If currentTheme <> lastStatusTheme Then
            lastStatusTheme = currentTheme
            If currentTheme = "dark" Then
                statusFormLabel.BackColor = Color.FromArgb(255, 39, 39, 42)
                statusFormLabel.ForeColor = Color.FromArgb(255, 250, 250, 250)
                statusFormClose.BackColor = Color.FromArgb(255, 39, 39, 42)
                statusFormClose.ForeColor = Color.FromArgb(255, 250, 250, 250)
            Else
                statusFormLabel.BackColor = Color.FromArgb(255, 235, 235, 235)
                statusFormLabel.ForeColor = Color.FromArgb(255, 39, 39, 42)
                statusFormClose.BackColor = Color.FromArgb(255, 235, 235, 235)
                statusFormClose.ForeColor = Color.FromArgb(255, 39, 39, 42)
            End If
        End If
    End Sub
    Public Sub StartStatusFormTimer()
        ' A dragged popup is pinned, so its timer is not restarted.
        If Not statusFormDragged Then statusFormTimer.Start()
    End Sub
    Public Sub PauseStatusFormTimer()
        statusFormTimer.Stop()
    End Sub
    Public Sub StatusLabelMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            isDragging = True
            ' startPoint is in label coordinates, where the press happened.
            startPoint = e.Location
        End If
    End Sub
    Public Sub StatusLabelMove(sender As Object, e As MouseEventArgs)
        If isDragging Then
            PauseStatusFormTimer()
            ' e.Location is relative to the label, which moves with the form, so the offset from
            ' the press point is the distance to move. Moving by that offset keeps the grabbed
            ' spot under the cursor.
            Dim deltaX As Integer = e.Location.X - startPoint.X
            Dim deltaY As Integer = e.Location.Y - startPoint.Y
            statusForm.Location = New Point(statusForm.Location.X + deltaX, statusForm.Location.Y + deltaY)
            ' Once moved, the popup counts as pinned: its timer stays paused and the close button
            ' appears.
            statusFormDragged = True
            statusFormClose.Visible = True
            statusFormClose.BringToFront()
        End If
    End Sub
    Public Sub StatusLabelMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            isDragging = False
        End If
    End Sub
    Public Sub StatusCloseMouseClick(sender As Object, e As MouseEventArgs)
        ' Closing also disposes the timer and clears the pinned flag, so the next hover treats the
        ' popup as fresh.
        statusForm.Hide()
        statusFormDisplayed = False
        statusFormTimer.Stop()
        statusFormTimer.Dispose()
        statusFormDragged = False
    End Sub
    Private Sub TrayMenu_Opened(sender As Object, e As EventArgs) Handles trayMenu.Opened
        trayMenuOpened = True
        ' Opening the menu hides the popup unless a drag has pinned it.
        If Not statusFormDragged Then
            statusForm.Hide()
            statusFormDisplayed = False
            statusFormTimer.Stop()
            statusFormTimer.Dispose()
        End If
    End Sub
    Private Sub TrayMenu_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles trayMenu.Closed
        trayMenuOpened = False
    End Sub
End Class
