' This partial form class reads files that other processes may be writing, with retries. It
' follows OS theme changes and passes them to the embedded web page. It shows toast or balloon
' notifications, runs CalculateAllowances once per minute, and shows a status form while the
' cursor stays still. State such as lastTheme, lastMinuteChecked, appOpening and
' initialStatusFormCursorPosition is shared with the rest of the class.
Imports System.IO
Imports System.Threading
Imports Microsoft.Toolkit.Uwp.Notifications

Partial Public Class ZenriDex
	Inherits System.Windows.Forms.Form

	'Timing


	Public Shared Function ReadAllTextWithRetry(filePath As String, Optional maxRetries As Integer = 3, Optional delayMilliseconds As Integer = 500) As String
		' FileShare.ReadWrite lets a file that is open for writing elsewhere still be read. With
		' the defaults of 3 attempts and 500 ms, the method sleeps twice, about 1 s in all, and
		' the third IOException is rethrown.
		For attempts As Integer = 1 To maxRetries
			Try
				Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
					Using reader As New StreamReader(fileStream)
						Return reader.ReadToEnd()
					End Using
				End Using
			Catch ex As IOException
				If attempts = maxRetries Then Throw
				Thread.Sleep(delayMilliseconds)
			End Try
		Next
		' This line is reached only when maxRetries is below 1, because the loop then never runs.
		Return Nothing
	End Function

	Public Function GetTheme() As String
		Return lastTheme
	End Function

	Private Sub ThemeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.UserPreferenceChangedEventArgs)
		If e.Category = Microsoft.Win32.UserPreferenceCategory.General Then 'System theme changed
			Dim newTheme = GetThemeFromOS()
			If newTheme <> lastTheme Then 'WCH is triggered twice at times for some reason so this avoids double updates!
				lastTheme = newTheme
				web.Document.InvokeScript("updateTheme")
			End If
			' The taskbar icon is refreshed on every General preference change, even when the
			' theme did not change.
			SetTaskbarIcon()
		End If
	End Sub

	Private Sub ShowNotification(ByVal title As String, ByVal message As String)
		If Environment.OSVersion.Version.Major > 6 OrElse (Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor >= 2) Then 'Use toast notifications on Windows 8/10
			Dim content = New ToastContentBuilder().AddHeader("ZenriDex Blocker", title, "null").AddText(message).GetToastContent()
			Dim notification As New Windows.UI.Notifications.ToastNotification(content.GetXml())
			Windows.UI.Notifications.ToastNotificationManager.CreateToastNotifier("ZenriDex.Blocker").Show(notification)
		Else 'Use balloon notifications on Windows 7 and below
			tray.BalloonTipTitle = title
			tray.BalloonTipText = message
			tray.BalloonTipIcon = ToolTipIcon.Info
			tray.ShowBalloonTip(10000)
		End If
	End Sub

	Private Sub CalculateAllowancesTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles calculateAllowancesTimer.Tick
		Dim currentMinute = Now.Minute
		' The timer ticks every 1000 ms but acts once per minute. A tick at second 1 of a new
		' minute is skipped, and the first tick at second 3 or later records the minute and runs
		' the calculation.
		If currentMinute <> lastMinuteChecked Then
			If Now.Second >= 3 Then 'Give everything 3 seconds to catch up 
				lastMinuteChecked = currentMinute
				CalculateAllowances()
			End If
		End If
	End Sub

	Private Function EscapeRegex(ByVal input As String) As String
		' Backslash is escaped first so later escapes are not doubled. "." is escaped before "*"
		' becomes ".*", so "a*.b" gives "a.*\.b".
		Return input.Replace("\", "\\").Replace(".", "\.").Replace("*", ".*").Replace("[", "\[").Replace("^", "\^").Replace("$", "\$").Replace("|", "\|").Replace("?", "\?").Replace("+", "\+").Replace("(", "\(").Replace(")", "\)").Replace("{", "\{").Replace("#", "\#")
	End Function

	Private Sub ZenriDex_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
		Try
			' Any exception from the page script is ignored.
			web.Document.InvokeScript("focusLost")
		Catch ex As Exception

		End Try
	End Sub

	Private Sub ZenriDex_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		statusFormLoading = False

	End Sub

#Region "Panel Functions"
	Async Function ShowStatusAfterDelay(ByVal delayMilliseconds As Integer) As Task
		Try
			Await Task.Delay(delayMilliseconds)

			Dim currentCursorPosition As Point = Cursor.Position

			' The form appears only after the opening period ends and only if the cursor moved
			' under 10 px on each axis during the delay.
			If Not appOpening AndAlso Math.Abs(initialStatusFormCursorPosition.X - currentCursorPosition.X) < 10 AndAlso Math.Abs(initialStatusFormCursorPosition.Y - currentCursorPosition.Y) < 10 Then
				statusFormClose.Visible = False
				ShowInactiveTopmost(statusForm)
				statusFormDisplayed = True
				AddHandler statusFormTimer.Tick, AddressOf HideStatusFormIfCursorMoved
				statusFormTimer.Interval = 100
				statusFormTimer.Start()
			End If

		Catch

		End Try
	End Function

	Private Sub HideStatusFormIfCursorMoved()
		Dim currentCursorPosition As Point = Cursor.Position
		' The 100 ms poll hides the form once the cursor is more than 30 px from the start point
		' on either axis.
		If Math.Abs(initialStatusFormCursorPosition.X - currentCursorPosition.X) > 30 OrElse Math.Abs(initialStatusFormCursorPosition.Y - currentCursorPosition.Y) > 30 Then
			statusForm.Hide()
			statusFormDisplayed = False

			statusFormTimer.Stop()
			statusFormTimer.Dispose()
		End If
	End Sub


#End Region
#Region "Misc"


	Async Function ResetAppOpening(ByVal delayMilliseconds As Integer) As Task
		Await Task.Delay(delayMilliseconds)
		' Until this runs, ShowStatusAfterDelay never shows the status form.
		appOpening = False
	End Function
#End Region

	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			' components owns the tray icon, menu and timer created in InitializeComponent.
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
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
