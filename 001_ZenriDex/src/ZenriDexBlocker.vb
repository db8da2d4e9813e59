Imports Microsoft.Win32
Imports System.ComponentModel.BackgroundWorker
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Security.AccessControl
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Microsoft.WindowsAPICodePack.Shell
Imports Newtonsoft.Json
Imports System.Security.Permissions
Imports System.Net.Sockets
Imports Microsoft.Data.Sqlite
Imports System.Globalization
Imports System.Security.Cryptography
Imports Microsoft.Win32.SafeHandles

Partial Public Class ZenriDex
    Inherits Form

    Private Sub TrayExit_Click(sender As Object, e As EventArgs) Handles trayExit.Click
        ' End stops the program at once without raising FormClosing, so cleanup has to run first.
        DisposeOpenObjects()
        End
    End Sub
    Private Sub ZenriDex_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close with CloseToTray set to the string "true" is cancelled; shutdown and
        ' other close reasons fall through to cleanup.
        If e.CloseReason = CloseReason.UserClosing AndAlso settings.Options.CloseToTray = "true" Then
            e.Cancel = True
            ignoreFirstStatusMouseMove = True
            ' Remembers whether the window was maximized so it can be reopened in that state.
            If Me.WindowState = FormWindowState.Maximized Then
                Me.WindowState = FormWindowState.Normal
                shouldReopenAppMaximized = True
            Else
                shouldReopenAppMaximized = False
            End If
            ShowInTaskbar = False
            Me.Hide()
        Else
            DisposeOpenObjects()
        End If

    End Sub
    Private Sub ShowInfo()
        ' "0.0#" with invariant culture always gives a dot and one or two decimals: 2 shows "2.0",
        ' 2.15 shows "2.15".
        MsgBox("ZenriDex Blocker" + vbNewLine + "Version " + currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) + vbNewLine + "https://www.focusvendor.example" & vbNewLine & vbNewLine & "ZenriDex Blocker temporarily blocks websites and applications to help you get work done." & vbNewLine & vbNewLine & "Copyright (c) 2026. ZenriDex Software Inc.", MsgBoxStyle.OkOnly, "About ZenriDex Blocker")
    End Sub

    Public settings As Settings

    ''' <summary>
    ''' Page host; ForceSettingsReload pushes fresh settings into it by calling a script function,
    ''' so its document must already be loaded.
    ''' </summary>
    Public WithEvents web As WebBrowser

    ''' <summary>
    ''' A right click on the tray icon enables this menu.
    ''' </summary>
    Friend WithEvents trayMenu As ContextMenuStrip

    Friend WithEvents tray As NotifyIcon

    ''' <summary>
    ''' currentVersion goes into the header of every error log entry with the "0.0#" invariant
    ''' format, so 4.9 prints as "4.9" and a whole number such as 5 would print as "5.0".
    ''' </summary>
    Private currentVersion As Double = 4.9

    Private firstRun As Boolean = False
    Private shouldReopenAppMaximized = False

    Private lastMinuteChecked As Integer = -1

    Private zoom As Integer = 100

    Private ignoreFirefoxPrivateBrowsing = False
    Private ignoreChromeIncognito = False
    Private ignoreBraveIncognito = False
    Private ignoreEdgePrivateWindows = False

    Private customUserDataChrome As String = Nothing
    Private customUserDataBrave As String = Nothing
    Private customUserDataEdge As String = Nothing

    Private allowances As New Dictionary(Of String, String)
    Private startBrowserSuffix As New Dictionary(Of String, String)

    Private lastTheme = GetThemeFromOS()

    Private statusFormText = ""
    Private statusFormLabel As New DoubleBufferedLabel()
    Private statusFormClose As New DoubleBufferedLabel()
    Private statusFormFont As New Font("Consolas", 8)
    Private isDragging As Boolean = False
    Private statusFormDisplayed As Boolean = False
    Private statusFormTimer As New System.Windows.Forms.Timer()
    Private statusFormDragged As Boolean = False

    Private trayMenuOpened As Boolean = False
    Private ignoreFirstStatusMouseMove As Boolean = True
    Private statusFormLoading As Boolean = True

    Private appOpening As Boolean = False

    ''' <summary>
    ''' Tray submenu listing the blocks that can be started. TrayMenu_Opening clears and refills it
    ''' every time the tray menu opens.
    ''' </summary>
    Friend WithEvents startTimerList As ToolStripMenuItem

    ''' <summary>
    ''' Cursor position at the hover that placed the popup. It is shared, like statusForm, so every
    ''' instance sees the same value.
    ''' </summary>
    Private Shared initialStatusFormCursorPosition As Point
    ''' <summary>
    ''' Grab point inside the status label, in label coordinates. It is recorded on left mouse down
    ''' and used to compute drag deltas.
    ''' </summary>
    Private startPoint As Point
    ''' <summary>
    ''' Last size applied to the popup, so GetTrayText resizes only when the measured text size
    ''' changes.
    ''' </summary>
    Private lastStatusFormSize As Size
    ''' <summary>
    ''' Theme the popup colors were last painted for. When the current theme matches, recoloring is
    ''' skipped.
    ''' </summary>
    Private lastStatusTheme As String

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents trayOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents trayAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents trayExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents calculateAllowancesTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' One borderless popup shared by every instance of the class, created when the type
    ''' initialises. Manual start position means the code must set its location itself. TopMost and
    ''' no taskbar button let it float above other windows as a status overlay.
    ''' </summary>
    Private Shared statusForm As New DoubleBufferedForm With {
        .FormBorderStyle = FormBorderStyle.None,
        .StartPosition = FormStartPosition.Manual,
        .ShowInTaskbar = False,
        .TopMost = True
    }

End Class
