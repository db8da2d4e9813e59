Imports Microsoft.Toolkit.Uwp.Notifications
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.IO.Pipes
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32
Imports Windows.UI.Popups
Imports Forms = System.Windows.Forms
Imports System.Threading
Imports System.Diagnostics
Imports System.DirectoryServices.AccountManagement
Imports System.Data.SQLite
Imports System.Linq

Partial Public Class ZenriDex
    Inherits Form

#Region "Variables"

#Region "Public"
#End Region

#Region "Private"

#End Region

#End Region

#Region "Methods"

#Region "Private"

    ''' <summary>
    ''' Starts or locks a block. For "command" and "menu", lockDuration is a minute count: -1
    ''' enables the block and keeps its own lock, 0 starts a scheduled block with no lock, and any
    ''' other value makes the block continuous with a timer ending that many minutes after the
    ''' current minute. For "command-password" and "command-random", the same argument carries a
    ''' password or a random-text length instead. Any other sender value changes nothing.
    ''' </summary>
    Private Sub QuickStartFrozen(sender As String, blockId As String, lockDuration As String, Optional targetStartTime As String = Nothing)
        Try
            If sender = "command" OrElse sender = "menu" Then
                ' Integer.Parse throws FormatException on non-numeric text. That lands in the
                ' Catch below, so nothing is edited or saved.
                Dim durationMinutes As Integer = Integer.Parse(lockDuration)
                ' Seconds are dropped so the end time falls on a whole minute. For example, at
                ' 14:37:42 with 90 minutes, currentTime is 14:37:00 and targetTime is 16:07:00.
                Dim currentTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                Dim targetTime = currentTime.AddMinutes(durationMinutes)
                Dim notificationMessage = ""
                Dim cleanBlockId = blockId
                ' Device-block keys carry a 14-character prefix, counting its comma. Removing it
                ' leaves only the user's own name for the notification text.
                If cleanBlockId.StartsWith("Frozen Turkey,") Then cleanBlockId = cleanBlockId.Remove(0, 14)
                If durationMinutes = -1 Then
                    settings.Blocks(blockId).Enabled = "true"
                    ' A time-based autostart is cleared because the block is being started by hand
                    ' now.
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    ' In Visual Basic an empty string also equals Nothing, so "" falls back to the
                    ' current time too.
                    If targetStartTime = Nothing Then
                        ' StartTime is "year,month,day,hour,minute" in invariant digits with no
                        ' zero padding, so 9:07 is stored with hour 9 and minute 7, not 09 and 07.
                        settings.Blocks(blockId).StartTime = Now.Year.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        settings.Blocks(blockId).StartTime = targetStartTime
                    End If
                    ' Only delay locks are rewritten, and only their "unlocked" text changes.
                    ' Every other lock kind is kept exactly as it was.
                    If settings.Blocks(blockId).Lock.StartsWith("delay,") Then
                        settings.Blocks(blockId).Lock = settings.Blocks(blockId).Lock.Replace("unlocked", "none")
                    End If

                    notificationMessage = """" & cleanBlockId & """ is now being blocked as-is."
                ElseIf durationMinutes = 0 Then
                    ' Only a scheduled block is changed here. For any other type this branch makes
                    ' no edits, but the save and reload below still run.
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        settings.Blocks(blockId).Enabled = "true"
                        If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                            settings.Blocks(blockId).Autostart = "none"
                        End If
                        If targetStartTime = Nothing Then
                            settings.Blocks(blockId).StartTime = Now.Year.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            settings.Blocks(blockId).StartTime = targetStartTime
                        End If

                        ' A lock of "none" matches the menu's "Start with no lock" item, which
                        ' carries 0.
                        settings.Blocks(blockId).Lock = "none"
                        notificationMessage = """" & cleanBlockId & """ is now being blocked."
                    End If
                Else
                    ' Every value other than -1 and 0 lands here. A negative count such as -5
                    ' therefore sets a timer five minutes before the current minute.
                    settings.Blocks(blockId).Enabled = "true"
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    If targetStartTime = Nothing Then
                        settings.Blocks(blockId).StartTime = Now.Year.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        settings.Blocks(blockId).StartTime = targetStartTime
                    End If
                    ' A scheduled block is converted to continuous before its timer is written. At
                    ' the same time its break is cleared and an autostart of "schedule" is reset
                    ' to "none".
                    If settings.Blocks(blockId).Type = "scheduled" Then
                        settings.Blocks(blockId).Break = "none"
                        settings.Blocks(blockId).Type = "continuous"
                        If settings.Blocks(blockId).Autostart = "schedule" Then
                            settings.Blocks(blockId).Autostart = "none"
                        End If
                    End If
                    ' Timer holds the end time in the same comma format as StartTime. In the
                    ' 90-minute example it ends with hour 16 and minute 7.
                    settings.Blocks(blockId).Timer = targetTime.Year.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & targetTime.Month.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                                             "," & targetTime.Day.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & targetTime.Hour.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                                             "," & targetTime.Minute.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    ' The message echoes the raw lockDuration text, so a one-day start reads as
                    ' "1440 minutes".
                    notificationMessage = """" & cleanBlockId & """ is now active for " & lockDuration & " minutes."
                End If

                ' The database write comes before the reload message, so the message never goes
                ' out ahead of the values it announces.
                WriteSettingsToDatabase()
                PipeSettingsReloadMessage()

                ' Only a start from the menu refreshes the hosted page and shows a notification. A
                ' "command" start is applied silently.
                If sender = "menu" Then
                    web.Document.InvokeScript("ForceSettingsUpdate", {SendSettings()})
                    ShowNotification("Your device block started!", notificationMessage)
                End If
            ElseIf sender = "command-password" Then
                Dim currentTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                ' A password lock applies only to scheduled blocks; for any other type nothing is
                ' changed or saved. In this branch lockDuration holds the password text, not
                ' minutes.
                If settings.Blocks(blockId).Type = "scheduled" Then
                    settings.Blocks(blockId).Enabled = "true"
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    settings.Blocks(blockId).StartTime = Now.Year.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    settings.Blocks(blockId).Break = "none"
                    ' In each schedule period, breaks of the randomText and delay kinds are passed
                    ' through ZeroDate. Other break kinds are left alone.
                    For Each period As Schedule In settings.Blocks(blockId).Schedule
                        If period.Break.StartsWith("randomText,") OrElse period.Break.StartsWith("delay,") Then
                            period.Break = ZeroDate(period.Break)
                        End If
                    Next

                    settings.Blocks(blockId).Lock = "password"
                    settings.Blocks(blockId).Password = lockDuration
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            ElseIf sender = "command-random" Then
                Dim currentTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
                ' Same flow as the password branch, except that lockDuration holds the random-text
                ' length, which is stored in RandomTextLength.
                If settings.Blocks(blockId).Type = "scheduled" Then
                    settings.Blocks(blockId).Enabled = "true"
                    If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
                        settings.Blocks(blockId).Autostart = "none"
                    End If
                    settings.Blocks(blockId).StartTime = Now.Year.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Month.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Day.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Hour.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Now.Minute.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    settings.Blocks(blockId).Break = "none"
                    For Each period As Schedule In settings.Blocks(blockId).Schedule
                        If period.Break.StartsWith("randomText,") OrElse period.Break.StartsWith("delay,") Then
                            period.Break = ZeroDate(period.Break)
                        End If
                    Next
                    settings.Blocks(blockId).Lock = "randomText"
                    settings.Blocks(blockId).RandomTextLength = lockDuration
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            End If
        Catch ex As Exception
            ' Errors are logged rather than shown, so the caller gets no signal that the start
            ' failed.
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opening the tray menu hides a hover popup and stops and disposes its timer. A popup the user
    ''' has dragged stays on screen.
    ''' </summary>
    Private Sub TrayMenu_Opened(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trayMenu.Opened
        trayMenuOpened = True

        If statusFormDragged = False Then
            statusForm.Hide()
            statusFormDisplayed = False
            statusFormTimer.Stop()
            statusFormTimer.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the flag lets a hover over the tray icon place the popup again.
    ''' </summary>
    Private Sub TrayMenu_Closed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles trayMenu.Closed
        trayMenuOpened = False
    End Sub

    ''' <summary>
    ''' Rebuilds the start submenu every time the tray menu opens, so it reflects each block's
    ''' current Enabled value. Each option's Name is its duration in minutes, such as "90", and each
    ''' parent entry's Name is the block key.
    ''' </summary>
    Private Sub TrayMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles trayMenu.Opening
        Try
            Dim itemsAdded As Boolean = False
            Dim regularSubmenu = New List(Of ToolStripMenuItem)
            Dim guardedFtSubmenu As List(Of ToolStripMenuItem) = New List(Of ToolStripMenuItem)
            ' The list is filled only when there is no settings password, or when the
            ' strict-password option is neither "true" nor lists "newblocks". Otherwise nothing is
            ' added and the submenu ends up disabled.
            If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, ",").Contains("newblocks")) Then
                For Each entry As KeyValuePair(Of String, Block) In settings.Blocks
                    ' Both the bare key and keys with the comma prefix are device blocks. They go
                    ' to a separate list instead of the regular one.
                    If entry.Key = "Frozen Turkey" OrElse entry.Key.StartsWith("Frozen Turkey,") Then
                        Dim displayName = entry.Key
                        If displayName.StartsWith("Frozen Turkey,") Then displayName = displayName.Remove(0, 14)
                        ' The parent entry starts disabled and gains options only when the block
                        ' is not running, so a running block appears as a greyed-out entry.
                        Dim mainFrozenTurkey = New ToolStripMenuItem(displayName & "...", Nothing, Nothing, entry.Key) With {.Enabled = False}

                        itemsAdded = True

                        ' Enabled is compared with the string "false". Any other value leaves the
                        ' entry greyed out with no options.
                        If entry.Value.Enabled = "false" Then
                            ' Device blocks offer the same durations as regular blocks, from 1440
                            ' down to 5 minutes, but have no 0-minute entry.
                            Dim ftOptions = New List(Of ToolStripMenuItem) From {
                                New ToolStripMenuItem("Block this device for 1 day", Nothing, AddressOf Me.QuickStartParseFromMenu, "1440"),
                                New ToolStripMenuItem("Block this device for 18 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "1080"),
                                New ToolStripMenuItem("Block this device for 12 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "720"),
                                New ToolStripMenuItem("Block this device for 8 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "480"),
                                New ToolStripMenuItem("Block this device for 7 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "420"),
                                New ToolStripMenuItem("Block this device for 6 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "360"),
                                New ToolStripMenuItem("Block this device for 5 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "300"),
                                New ToolStripMenuItem("Block this device for 4 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "240"),
                                New ToolStripMenuItem("Block this device for 3 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "180"),
                                New ToolStripMenuItem("Block this device for 2 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "120"),
                                New ToolStripMenuItem("Block this device for 90 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "90"),
                                New ToolStripMenuItem("Block this device for 1 hour", Nothing, AddressOf Me.QuickStartParseFromMenu, "60"),
                                New ToolStripMenuItem("Block this device for 50 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "50"),
                                New ToolStripMenuItem("Block this device for 45 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "45"),
                                New ToolStripMenuItem("Block this device for 40 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "40"),
                                New ToolStripMenuItem("Block this device for 30 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "30"),
                                New ToolStripMenuItem("Block this device for 25 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "25"),
                                New ToolStripMenuItem("Block this device for 20 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "20"),
                                New ToolStripMenuItem("Block this device for 15 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "15"),
                                New ToolStripMenuItem("Block this device for 10 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "10"),
                                New ToolStripMenuItem("Block this device for 5 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "5")
                            }
                            mainFrozenTurkey.Enabled = True
                            mainFrozenTurkey.DropDownItems.AddRange(ftOptions.ToArray())
                        End If

                        ' Continue For keeps a device block out of the regular list built below.
                        guardedFtSubmenu.Add(mainFrozenTurkey)
                        Continue For
                    End If

                    Dim mainBlock As ToolStripMenuItem = New ToolStripMenuItem(entry.Key & "...", Nothing, Nothing, entry.Key) With {.Enabled = False}

                    itemsAdded = True

                    If entry.Value.Enabled = "false" Then
                        Dim blockOptions As List(Of ToolStripMenuItem) = New List(Of ToolStripMenuItem) From {
                                New ToolStripMenuItem("Start and lock for 1 day", Nothing, AddressOf Me.QuickStartParseFromMenu, "1440"),
                                New ToolStripMenuItem("Start and lock for 18 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "1080"),
                                New ToolStripMenuItem("Start and lock for 12 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "720"),
                                New ToolStripMenuItem("Start and lock for 8 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "480"),
                                New ToolStripMenuItem("Start and lock for 7 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "420"),
                                New ToolStripMenuItem("Start and lock for 6 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "360"),
                                New ToolStripMenuItem("Start and lock for 5 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "300"),
                                New ToolStripMenuItem("Start and lock for 4 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "240"),
                                New ToolStripMenuItem("Start and lock for 3 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "180"),
                                New ToolStripMenuItem("Start and lock for 2 hours", Nothing, AddressOf Me.QuickStartParseFromMenu, "120"),
                                New ToolStripMenuItem("Start and lock for 90 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "90"),
                                New ToolStripMenuItem("Start and lock for 1 hour", Nothing, AddressOf Me.QuickStartParseFromMenu, "60"),
                                New ToolStripMenuItem("Start and lock for 50 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "50"),
                                New ToolStripMenuItem("Start and lock for 45 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "45"),
                                New ToolStripMenuItem("Start and lock for 40 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "40"),
                                New ToolStripMenuItem("Start and lock for 30 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "30"),
                                New ToolStripMenuItem("Start and lock for 25 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "25"),
                                New ToolStripMenuItem("Start and lock for 20 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "20"),
                                New ToolStripMenuItem("Start and lock for 15 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "15"),
                                New ToolStripMenuItem("Start and lock for 10 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "10"),
                                New ToolStripMenuItem("Start and lock for 5 minutes", Nothing, AddressOf Me.QuickStartParseFromMenu, "5"),
                                New ToolStripMenuItem("Start with no lock", Nothing, AddressOf Me.QuickStartParseFromMenu, "0")
                        }
                        mainBlock.Enabled = True
                        mainBlock.DropDownItems.AddRange(blockOptions.ToArray())
                    End If

                    regularSubmenu.Add(mainBlock)
                Next
            End If

            ' Old items are removed first. Without this, each opening would append another full
            ' set.
            startTimerList.DropDownItems.Clear()

            ' itemsAdded is set by both kinds of entry, so it is true even when only device blocks
            ' were found.
            If itemsAdded Then
                startTimerList.Enabled = True
                ' Entries are sorted by their shown text, trailing "..." included, so regular
                ' blocks appear in alphabetical order.
                startTimerList.DropDownItems.AddRange(regularSubmenu.OrderBy(Function(x) x.Text).ToArray)
                ' Device blocks appear below a separator only when the device-block mode option is
                ' "true". Otherwise they are built but never shown.
                If settings.Options.FrozenTurkeyMode = "true" Then
                    startTimerList.DropDownItems.Add(New ToolStripSeparator())
                    startTimerList.DropDownItems.AddRange(guardedFtSubmenu.OrderBy(Function(x) x.Text).ToArray)
                End If
            Else
                startTimerList.Enabled = False
            End If
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

#Region "Status form"

    ''' <summary>
    ''' Places the status popup above the tray icon on hover. Nothing happens if it is already
    ''' displayed, if the tray menu is open, or if a strict settings password lists "overview".
    ''' Errors here are swallowed without logging.
    ''' </summary>
    Private Sub tray_MouseMove(sender As Object, e As MouseEventArgs) Handles tray.MouseMove
        Try
            If Not statusFormDisplayed AndAlso Not trayMenuOpened Then
                If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, ",").Contains("overview")) Then
                    If ignoreFirstStatusMouseMove Then
                        ignoreFirstStatusMouseMove = False
                        Return
                    End If

                    initialStatusFormCursorPosition = Cursor.Position
                    ' The popup is centred horizontally on the cursor, with its bottom edge 25
                    ' pixels above it. For example, with the cursor at (1000, 1050) and a 200 by
                    ' 40 popup, it lands at (900, 985).
                    statusForm.Location = New Point(initialStatusFormCursorPosition.X - statusForm.Width \ 2, initialStatusFormCursorPosition.Y - statusForm.Height - 25)

                    ' Showing is deferred through ShowStatusAfterDelay(100) and is skipped while
                    ' the popup is visible or statusFormLoading is set.
                    If statusForm.Visible = False And statusFormLoading = False Then
                        ShowStatusAfterDelay(100)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the popup text, sizes the popup to fit it and applies theme colors. The size and colors
    ''' are only touched when they differ from the last call.
    ''' </summary>
    Public Sub GetTrayText(ByVal text As String)
        Dim newSize As Size = TextRenderer.MeasureText(text, statusFormFont)

        If newSize <> lastStatusFormSize Then
            statusForm.Size = newSize
            lastStatusFormSize = newSize
        End If

        statusFormLabel.Text = text
        ' The close label is pinned 2 pixels from the right edge and 5 from the top. With a
        ' 180-pixel client width and a 16-pixel label, x is 162. It is repositioned on every call
        ' because the width changes with the text.
        statusFormClose.Location = New Point(statusForm.ClientSize.Width - statusFormClose.Width - 2, 5)

        Dim currentTheme = settings.Options.Theme

        ' "system" is resolved to lastTheme, so the popup follows the last theme that was
        ' determined.
        If currentTheme = "system" Then
            currentTheme = lastTheme
        End If

        If currentTheme <> lastStatusTheme Then
            lastStatusTheme = currentTheme

            ' Any theme other than "dark" gets the light colors.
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

    ''' <summary>
    ''' Restarts the popup timer, except while the popup is dragged, so a dragged popup stays until
    ''' the user closes it.
    ''' </summary>
    Public Sub StartStatusFormTimer()
        If statusFormDragged = False Then
            statusFormTimer.Start()
        End If
    End Sub

    Public Sub PauseStatusFormTimer()
        statusFormTimer.Stop()
    End Sub

    ''' <summary>
    ''' Only the left button starts a drag. The press point is kept in label coordinates.
    ''' </summary>
    Public Sub StatusLabelMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            isDragging = True
            startPoint = e.Location
        End If
    End Sub

    ''' <summary>
    ''' The label moves with the form, so e.Location stays measured from the grab point, and the
    ''' delta moves the form by exactly the cursor's travel. For example, grabbing at (10, 5) and
    ''' moving to (14, 8) shifts the popup by (4, 3). Dragging also pauses the timer, marks the
    ''' popup as dragged and shows the close label on top.
    ''' </summary>
    Public Sub StatusLabelMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If isDragging Then
            PauseStatusFormTimer()
            Dim deltaX As Integer = e.Location.X - startPoint.X
            Dim deltaY As Integer = e.Location.Y - startPoint.Y

            statusForm.Location = New Point(statusForm.Location.X + deltaX, statusForm.Location.Y + deltaY)

            statusFormDragged = True

            statusFormClose.Visible = True
            statusFormClose.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Releasing the left button ends the drag. The popup stays marked as dragged until it is
    ''' closed.
    ''' </summary>
    Public Sub StatusLabelMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            isDragging = False
        End If
    End Sub

    ''' <summary>
    ''' Closing hides the popup, stops and disposes its timer, and clears the dragged flag so hover
    ''' placement and the tray menu behave as before.
    ''' </summary>
    Public Sub StatusCloseMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        statusForm.Hide()
        statusFormDisplayed = False
        statusFormTimer.Stop()
        statusFormTimer.Dispose()
        statusFormDragged = False
    End Sub

#End Region

    ''' <summary>
    ''' Opens the update page in the default browser. Under .NET Framework, Process.Start on a URL
    ''' goes through shell execution, and a failure is logged instead of thrown.
    ''' </summary>
    Public Sub UpdateButton()
        Try
            Process.Start("http://vendor.example/support/update/win/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like UpdateButton, but for the upgrade page.
    ''' </summary>
    Public Sub UpgradeButton()
        Try
            Process.Start("https://vendor.example/support/upgrade/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like UpdateButton, but for the story page.
    ''' </summary>
    Public Sub StoryButton()
        Try
            Process.Start("https://vendor.example/support/story/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

#End Region

#End Region

End Class
