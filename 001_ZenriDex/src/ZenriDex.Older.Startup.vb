Imports Microsoft.Toolkit.Uwp.Notifications
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Interop.SHDocVw
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json
Imports System.Data
Imports Newtonsoft.Json.Linq
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Declare Auto Function InternetGetConnectedState Lib "wininet.dll" (ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean

    Private Declare Auto Function AttachConsole Lib "kernel32.dll" (ByVal dwProcessId As Integer) As Boolean

    Private Const ATTACH_PARENT_PROCESS As Integer = -1

    Enum DeviceCap
        VERTRES = 10
        DESKTOPVERTRES = 117
        LOGPIXELSY = 90
    End Enum

    <DllImport("gdi32.dll")>
    Private Shared Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As DeviceCap) As Int32
    End Function


    ''' <summary>
    ''' Shows the window without taking focus from the app the user is in. It then places it in the
    ''' topmost band at its current left, top, width and height, again without activating it.
    ''' </summary>
    Public Shared Sub ShowInactiveTopmost(ByVal frm As Form)
        ShowWindow(frm.Handle, SW_SHOWNOACTIVATE)
        SetWindowPos(frm.Handle.ToInt32, HWND_TOPMOST, frm.Left, frm.Top, frm.Width, frm.Height, SWP_NOACTIVATE)
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As Boolean
    End Function

    Const SW_SHOWNOACTIVATE As Int32 = 4

    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(ByVal hWnd As Int32, ByVal hWndInsertAfter As Int32,
                             ByVal X As Int32, ByVal Y As Int32, ByVal cx As Int32,
                             ByVal cy As Int32, ByVal uFlags As UInt32) As Boolean
    End Function

    Const HWND_TOPMOST As Int32 = -1
    Const SWP_NOACTIVATE As UInt32 = &H10

    ''' <summary>
    ''' Reads GDI device caps from the desktop DC to get the display scale. It prefers the ratio of
    ''' physical to logical vertical resolution. When that ratio is exactly 1 (no resolution
    ''' virtualisation), it falls back to logical DPI over the 96 baseline, e.g. 120/96 gives 1.25.
    ''' </summary>
    Private Function GetScalingFactors() As Single
        Using g As Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            Dim desktop As IntPtr = g.GetHdc
            Try
                Dim screenResolution As Integer = GetDeviceCaps(desktop, DeviceCap.VERTRES)
                Dim desktopResolution As Integer = GetDeviceCaps(desktop, DeviceCap.DESKTOPVERTRES)
                Dim desktopDPI As Integer = GetDeviceCaps(desktop, DeviceCap.LOGPIXELSY)
                ' VB's / on two Integers yields a floating result, so 1080/720 gives 1.5 rather than
                ' truncating to 1.
                Dim scaleResolution As Single = desktopResolution / screenResolution
                Dim scaleDPI As Single = desktopDPI / 96
                If scaleResolution <> 1 Then
                    Return scaleResolution
                Else
                    Return scaleDPI
                End If
            Finally
                g.ReleaseHdc(desktop)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Turns the display scale into a browser zoom percentage. The curve is steeper than linear,
    ''' and the result is clamped to 10–1000. Any failure while querying the display leaves a
    ''' neutral 100.
    ''' </summary>
    Private Sub SetZoomDependingOnDPI()
        Try
            Dim scalingFactor As Double = GetScalingFactors()
            ' Worked example: a factor of 1.25 gives 100 × 1.25^1.89 ≈ 152.5, stored as 152 in the
            ' Integer; a factor of 1.5 gives about 215.
            zoom = 100 * Math.Pow(scalingFactor, 1.89)
            zoom = Math.Max(10, Math.Min(zoom, 1000))
        Catch ex As Exception
            zoom = 100
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure scripting is allowed for the embedded web UI, first in the current user's zone
    ''' settings and then in the machine-wide ones. At each level the user either enables it through
    ''' Internet Properties or the process ends.
    ''' </summary>
    Private Sub CheckJSEnabled()
        Dim runLMFallback As Boolean = False

        Try
            ' A nonzero value here is what the code treats as scripting being disabled. A zero
            ' value passes straight through to the machine-level check.
            If CInt(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3", False).GetValue("1400")) <> 0 Then
                If MsgBox("ZenriDex Blocker requires Javascript to be enabled in ""Internet Properties"" to display properly. Would you like to do this now?", MsgBoxStyle.YesNo, "ZenriDex Blocker - Javascript Required") = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("inetcpl.cpl")
                    MsgBox("In the ""Internet Properties"" window, please do the following:" & vbCrLf & vbCrLf & "1) Click the Security tab." & vbCrLf & "2) Ensure ""Internet"" is highlighted at the top." & vbCrLf & "3) Click the ""Custom Level..."" button." & vbCrLf & "4) In the pop-up, scroll to the ""Scripting"" section (near the bottom)." & vbCrLf & "5) Click ""Enable"" under ""Active scripting"" then click ""OK.""" & vbCrLf & "6) Click ""Yes"" to accept the warning, then click ""OK"" again to close the ""Internet Properties"" window." & vbCrLf & "7) Click ""OK"" below once this is done.", MsgBoxStyle.OkOnly, "ZenriDex Blocker - How To Enable Javascript")
                    ' Process.Start returns at once, so the instruction box is the only wait for
                    ' the user. The value is re-read after they click OK, and the app ends if it
                    ' is still nonzero.
                    If CInt(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3", False).GetValue("1400")) <> 0 Then
                        MsgBox("Javascript is still not enabled. Please re-launch the program to try again.", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Javascript Required")
                        End
                    Else
                        MsgBox("Thanks for enabling Javascript!", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Thank You")
                    End If
                Else
                    End
                End If
            Else
                runLMFallback = True
            End If
        Catch ex As Exception
            ' An error while reading the user-level value counts as passing and moves on to the
            ' machine-level check.
            runLMFallback = True
        End Try

        ' runLMFallback stays False when the user had to enable scripting at user level, so in that path the
        ' machine-level check is skipped.
        If runLMFallback Then
            Try
                If CInt(GetLMRegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3").GetValue("1400")) <> 0 Then
                    If MsgBox("ZenriDex Blocker requires Javascript to be enabled in ""Internet Properties"" to display properly. Would you like to do this now?", MsgBoxStyle.YesNo, "ZenriDex Blocker - Javascript Required") = MsgBoxResult.Yes Then
                        System.Diagnostics.Process.Start("inetcpl.cpl")
                        MsgBox("In the ""Internet Properties"" window, please do the following:" & vbCrLf & vbCrLf & "1) Click the Security tab." & vbCrLf & "2) Ensure ""Internet"" is highlighted at the top." & vbCrLf & "3) Click the ""Custom Level..."" button." & vbCrLf & "4) In the pop-up, scroll to the ""Scripting"" section (near the bottom)." & vbCrLf & "5) Click ""Enable"" under ""Active scripting"" then click ""OK.""" & vbCrLf & "6) Click ""Yes"" to accept the warning, then click ""OK"" again to close the ""Internet Properties"" window." & vbCrLf & "7) Click ""OK"" below once this is done.", MsgBoxStyle.OkOnly, "ZenriDex Blocker - How To Enable Javascript")
                        If CInt(GetLMRegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3").GetValue("1400")) <> 0 Then
                            MsgBox("Javascript is still not enabled. Please re-launch the program to try again.", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Javascript Required")
                            End
                        Else
                            MsgBox("Thanks for enabling Javascript!", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Thank You")
                        End If
                    Else
                        End
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops the app on unsupported platforms. Windows 6.1 and later, including any major version
    ''' above 6, must host IE 11 or newer in the WebBrowser control. Versions 6.0 and below are
    ''' refused outright. Any exception during the check lets startup continue.
    ''' </summary>
    Private Sub CheckVersions()
        Try
            ' The process ends after this prompt whichever button is chosen; Yes only opens the
            ' download page first.
            If (Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor <> 0 AndAlso web.Version.Major < 11) OrElse (Environment.OSVersion.Version.Major > 6 AndAlso web.Version.Major < 11) Then
                If MsgBox("ZenriDex Blocker requires Internet Explorer 11 or later to run. Would you like to download the latest version now?", MsgBoxStyle.YesNo, "ZenriDex Blocker - IE 11 Required") = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("https://vendor.example/support/Version-IE/")
                End If
                End
            ElseIf (Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor = 0) OrElse Environment.OSVersion.Version.Major < 6 Then
                ' Reached only when the IE test above did not match, i.e. for 6.0 or anything
                ' older than major version 6.
                MsgBox("ZenriDex Blocker requires Windows 7 or later to run. Please update Windows and try again.", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Windows Version Unsupported")
                End
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs first at load so the app does not start while the installer still has its flag set.
    ''' </summary>
    Private Sub EnsureNotWaitingOnFirstLaunch()
        Try
            ' Only the exact string "true" blocks startup; a missing value or any other text lets
            ' it continue.
            If GetLMRegistryKey("Software\ZenriDex\Blocker\Settings").GetValue("JustInstalled") IsNot Nothing AndAlso CStr(GetLMRegistryKey("Software\ZenriDex\Blocker\Settings").GetValue("JustInstalled")) = "true" Then
                MsgBox("The installation hasn't completely finished yet. Please wait for the app to launch automatically or wait a minute before launching the app again.", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Busy Installing...")
                End
            End If
        Catch ex As Exception
            ' Any exception while reading the install flag is treated as damaged registry keys.
            ' The message lists the install folder and registry paths, and the process then ends.
            MsgBox("ZenriDex Blocker detected missing registry keys needed for the app to open. This can happen if you just installed the app, recently made changes to your antivirus software, or used registry cleaning software." & vbCrLf & vbCrLf & "To fix this, please restart your computer. If you still have issues, please temporarily disable your antivirus or other security software and run the ZenriDex Blocker installer again. If you prefer to keep your antivirus enabled, you can add exceptions for files in:" & vbCrLf & vbCrLf & AppDomain.CurrentDomain.BaseDirectory & vbCrLf & vbCrLf & "Also add exceptions to allow registry key changes to:" & vbCrLf & vbCrLf & "(HKLM)\Software\ZenriDex" & vbCrLf & "(HKLM/HKCU)\Software\Google\Chrome" & vbCrLf & "(HKLM/HKCU)\Software\Microsoft\Edge" & vbCrLf & "(HKLM/HKCU)\Software\Mozilla" & vbCrLf & "(HKLM/HKCU)\Software\WOW6432Node\Google\Chrome" & vbCrLf & "(HKLM/HKCU)\Software\WOW6432Node\Microsoft\Edge" & vbCrLf & "(HKLM/HKCU)\Software\WOW6432Node\Mozilla", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Missing Registry Keys")
            End
        End Try
    End Sub

    ''' <summary>
    ''' Writes -1 as a DWORD under the current user's Internet Explorer Styles key. Failures, such
    ''' as the key not opening for writing, are silently ignored.
    ''' </summary>
    Private Sub AddMaxScriptStatementsKey()
        Try
            Dim value As Integer = -1
            Using key As RegistryKey = GetCURegistryKey("Software\Microsoft\Internet Explorer\Styles", True)
                key.SetValue("MaxScriptStatements", value, RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Picks the opposite-toned tray icon, a light icon on a dark taskbar and a dark one otherwise,
    ''' so it stays visible.
    ''' </summary>
    Private Sub SetTaskbarIcon()
        If GetTaskBarThemeFromOS() = "dark" Then
            tray.Icon = My.Resources.taskbar_icon_light
        Else
            tray.Icon = My.Resources.taskbar_icon_dark
        End If
    End Sub

    ''' <summary>
    ''' Startup order matters. Install, version and scripting checks come first because each can end
    ''' the process before any database or UI is touched. OpenDatabases likewise ends the process on
    ''' failure, so everything after it runs with open connections.
    ''' </summary>
    Private Sub ZenriDex_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        EnsureNotWaitingOnFirstLaunch()

        ' Registered before the icon is first set so later theme changes can refresh the tray
        ' icon.
        AddHandler Microsoft.Win32.SystemEvents.UserPreferenceChanged, AddressOf ThemeChanged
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
        ' Computed once immediately so values exist before the timer's first tick, then kept
        ' current by the timer.
        CalculateAllowances()
        calculateAllowancesTimer.Start()

        ' The label fills the popup and is the drag surface, hence the move cursor. UseMnemonic is
        ' off so an ampersand in status text is shown literally instead of being treated as an
        ' access key.
        statusFormLabel = New DoubleBufferedLabel With {
            .Cursor = Cursors.SizeAll,
            .UseMnemonic = False,
            .Text = statusFormText,
            .Font = statusFormFont,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft
        }
        ' Hovering pauses the popup's timer and leaving restarts it. Mouse down, move and up
        ' together drive dragging the popup around.
        AddHandler statusFormLabel.MouseEnter, Sub(a, b) PauseStatusFormTimer()
        AddHandler statusFormLabel.MouseLeave, Sub(a, b) StartStatusFormTimer()
        AddHandler statusFormLabel.MouseDown, AddressOf StatusLabelMouseDown
        AddHandler statusFormLabel.MouseMove, AddressOf StatusLabelMove
        AddHandler statusFormLabel.MouseUp, AddressOf StatusLabelMouseUp
        statusForm.Controls.Add(statusFormLabel)

        ' Close glyph starts hidden and is anchored to the top-right corner, so it stays in place
        ' when the popup is resized.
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

        ' Script errors from the page are kept from raising dialogs. The form itself is exposed to
        ' page script, so its public members are callable from the web UI.
        web.ScriptErrorsSuppressed = True
        web.ObjectForScripting = Me

        ' The UI page is loaded from the web folder beside the running executable, not from the
        ' working directory.
        web.Navigate(Path.GetDirectoryName(Assembly.GetEntryAssembly.Location) & "\web\index.html")

        statusFormLoading = False
    End Sub

    ''' <summary>
    ''' Opens the four SQLite connections in order. If an open fails with a general exception, an
    ''' empty database file is created under the common application data ZenriDex folder when
    ''' absent, and the open is retried once. A failed retry falls through to the outer handler,
    ''' which logs the error, warns that the databases are locked and ends the process.
    ''' </summary>
    Public Sub OpenDatabases()
        Try
            Try
                dbApp.Open()
            Catch ex As SQLiteException
                ' A locked or corrupt database is not helped by creating the file, so it goes
                ' straight to the outer handler.
                Throw
            Catch ex As Exception
                ' File.Create returns an open stream; disposing it at once releases the handle so
                ' the SQLite open that follows can use the file.
                If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-app.db") Then
                    File.Create(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-app.db").Dispose()
                End If
                dbApp.Open()
            End Try
            Try
                dbBrowser.Open()
            Catch ex As Exception
                If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-browser.db") Then
                    File.Create(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-browser.db").Dispose()
                End If
                dbBrowser.Open()
            End Try
            Try
                dbHelper.Open()
            Catch ex As Exception
                If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-helper.db") Then
                    File.Create(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-helper.db").Dispose()
                End If
                dbHelper.Open()
            End Try
            Try
                dbService.Open()
            Catch ex As Exception
                If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-service.db") Then
                    File.Create(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex\data-service.db").Dispose()
                End If
                dbService.Open()
            End Try
        Catch ex As Exception
            ' Reached by the second failure of any connection, so connections opened before it
            ' stay open until the process ends.
            WriteError(ex)
            MsgBox("The databases where your settings are stored are locked and can't be opened. Try opening ZenriDex Blocker in a few seconds.", MsgBoxStyle.Exclamation, "Error Reading Database")
            End
        End Try
    End Sub

End Class
