Imports Microsoft.Toolkit.Uwp.Notifications
Imports Windows.UI.Notifications

Partial Public Class ZenriDex
    Inherits Form

#Region "Theme and notifications"

#Region "View management"

    ''' <summary>
    ''' Returns the cached value rather than querying the OS, so it reflects the last change
    ''' seen by ThemeChanged.
    ''' </summary>
    Public Function GetTheme() As String
        Return lastTheme
    End Function

    ''' <summary>
    ''' Matches the signature of Microsoft.Win32.SystemEvents.UserPreferenceChanged. Only
    ''' General-category changes are examined, and the taskbar icon is refreshed on every such
    ''' change even when the theme itself is unchanged.
    ''' </summary>
    Private Sub ThemeChanged(sender As Object, e As Microsoft.Win32.UserPreferenceChangedEventArgs)

        If e.Category = Microsoft.Win32.UserPreferenceCategory.General Then

            Dim currentTheme = GetThemeFromOS()
            If currentTheme <> lastTheme Then
                lastTheme = currentTheme
                web.Document.InvokeScript("updateTheme")
            End If

            ' They may have changed task bar color
            SetTaskbarIcon()

        End If

    End Sub

#End Region

#Region "Notifications"

    Private Sub ShowNotification(ByVal title As String, ByVal message As String)
        ' Major above 6, or 6 with minor 2 or more, takes the toast path. For example, 6.1
        ' uses the balloon and 6.2 or 10.0 use toasts.
        If Environment.OSVersion.Version.Major > 6 OrElse (Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor >= 2) Then

            ' The header's id and title are fixed, and the caller's title becomes the header
            ' text. The message is the only body line.
            Dim toastContent = (New ToastContentBuilder).AddHeader("ZenriDex Blocker", title, "null").AddText(message).GetToastContent()
            Dim toast = New ToastNotification(toastContent.GetXml())

            ' A notifier is created for the fixed app id on every call, and no reference to it
            ' is kept.
            ToastNotificationManager.CreateToastNotifier("ZenriDex.Blocker").Show(toast)

        Else

            ' Windows 7 fallback
            tray.BalloonTipTitle = title
            tray.BalloonTipText = message
            tray.BalloonTipIcon = ToolTipIcon.Info
            tray.ShowBalloonTip(10000)

        End If
    End Sub

    ''' <summary>
    ''' Shows the popup only if the cursor stayed within 10 px on each axis of
    ''' initialStatusFormCursorPosition during the delay. It then hides the popup once the
    ''' cursor drifts more than 20 px away. For example, from an anchor of (100,100), the popup
    ''' shows at (105,108) and hides at (125,100).
    ''' </summary>
    Public Async Function ShowStatusAfterDelay(delayMilliseconds As Integer) As Task

        Await Task.Delay(delayMilliseconds)

        Try

            Dim cursorPosition As Point = Cursor.Position

            ' While appOpening is set, the popup is suppressed. ResetAppOpening clears the
            ' flag after its own delay.
            If Not appOpening AndAlso
            Math.Abs(initialStatusFormCursorPosition.X - cursorPosition.X) < 10 AndAlso
            Math.Abs(initialStatusFormCursorPosition.Y - cursorPosition.Y) < 10 Then

                statusFormClose.Visible = False
                ShowInactiveTopmost(statusForm)

                statusFormDisplayed = True
                ' The handler polls every 100 ms. The gap between the 10 px and 20 px limits
                ' keeps small jitter from hiding the popup it just showed.
                AddHandler statusFormTimer.Tick, Sub()
                                                     Dim currentCursorPosition As Point = Cursor.Position
                                                     If Math.Abs(initialStatusFormCursorPosition.X - currentCursorPosition.X) > 20 OrElse
                                                     Math.Abs(initialStatusFormCursorPosition.Y - currentCursorPosition.Y) > 20 Then
                                                         statusForm.Hide()
                                                         statusFormDisplayed = False
                                                         statusFormTimer.Stop()
                                                         ' The timer is disposed after stopping, so it is not
                                                         ' used again from this handler.
                                                         statusFormTimer.Dispose()
                                                     End If
                                                 End Sub
                statusFormTimer.Interval = 100
                statusFormTimer.Start()

            End If

        Catch ex As Exception

        End Try

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Ticks every 1000 ms. At 10:05:01 minute 5 differs but the second is below 3, so it
    ''' waits. At 10:05:03 it calculates and records 5, and later ticks in that minute return
    ''' early.
    ''' </summary>
    Private Sub CalculateAllowancesTimer_Tick(sender As Object, e As EventArgs) Handles calculateAllowancesTimer.Tick

        Dim currentMinute As Integer = Now.Minute

        If currentMinute = lastMinuteChecked Then
            Return
        End If

        'Wait for minute to expire
        If Now.Second >= 3 Then
            lastMinuteChecked = currentMinute
            CalculateAllowances()
        End If

    End Sub

    ' Also replace . with \. and * with .* so user can type in *.domain.com and have all sub domains get blocked
    Private Function EscapeRegex(input As String) As String
        ' Backslash is escaped first so the backslashes added later are not doubled. Dot is
        ' escaped before star, so "*.domain.com" becomes ".*\.domain\.com".
        Return input.Replace("\", "\\").Replace(".", "\.").Replace("*", ".*").Replace("[", "\[").Replace("^", "\^").Replace("$", "\$").Replace("|", "\|").Replace("?", "\?").Replace("+", "\+").Replace("(", "\(").Replace(")", "\)").Replace("{", "\{").Replace("#", "\#")
    End Function

    Private Sub ZenriDex_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate

        ' Tells the page script whenever the window loses activation.
        web.Document.InvokeScript("focusLost")

    End Sub

    Public Async Function ResetAppOpening(delayMilliseconds As Integer) As Task

        Await Task.Delay(delayMilliseconds)
        appOpening = False

    End Function


    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container owns the tray icon, its menu and the allowance timer, so disposing
            ' it removes the tray icon. Finally guarantees the base form is disposed even if
            ' that throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ZenriDex))
        Me.tray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.trayMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.trayOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.startTimerList = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.trayAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.trayExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.web = New System.Windows.Forms.WebBrowser()
        Me.calculateAllowancesTimer = New System.Windows.Forms.Timer(Me.components)
        Me.trayMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'tray
        '
        Me.tray.ContextMenuStrip = Me.trayMenu
        Me.tray.Icon = CType(resources.GetObject("tray.Icon"), System.Drawing.Icon)
        Me.tray.Visible = True
        '
        'trayMenu
        '
        Me.trayMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.trayMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.trayOpen, Me.startTimerList, Me.ToolStripSeparator1, Me.trayAbout, Me.trayExit})
        Me.trayMenu.Name = "ContextMenuStrip1"
        Me.trayMenu.Size = New System.Drawing.Size(227, 98)
        '
        'trayOpen
        '
        Me.trayOpen.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.trayOpen.Name = "trayOpen"
        Me.trayOpen.Size = New System.Drawing.Size(226, 22)
        Me.trayOpen.Text = "Open ZenriDex Blocker..."
        '
        'startTimerList
        '
        Me.startTimerList.Enabled = False
        Me.startTimerList.Name = "startTimerList"
        Me.startTimerList.Size = New System.Drawing.Size(226, 22)
        Me.startTimerList.Text = "Start block"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(223, 6)
        '
        'trayAbout
        '
        Me.trayAbout.Name = "trayAbout"
        Me.trayAbout.Size = New System.Drawing.Size(226, 22)
        Me.trayAbout.Text = "About"
        '
        'trayExit
        '
        Me.trayExit.Name = "trayExit"
        Me.trayExit.Size = New System.Drawing.Size(226, 22)
        Me.trayExit.Text = "Exit"
        '
        'web
        '
        Me.web.AllowWebBrowserDrop = False
        Me.web.Dock = System.Windows.Forms.DockStyle.Fill
        Me.web.Location = New System.Drawing.Point(0, 0)
        Me.web.MinimumSize = New System.Drawing.Size(960, 620)
        Me.web.Name = "web"
        Me.web.ScrollBarsEnabled = False
        Me.web.Size = New System.Drawing.Size(1008, 641)
        Me.web.TabIndex = 1
        Me.web.WebBrowserShortcutsEnabled = False
        '
        'calculateAllowancesTimer
        '
        Me.calculateAllowancesTimer.Interval = 1000
        '
        'ZenriDex
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1008, 641)
        Me.Controls.Add(Me.web)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MinimumSize = New System.Drawing.Size(1024, 680)
        Me.Name = "ZenriDex"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZenriDex Blocker"
        Me.trayMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
