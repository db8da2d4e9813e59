' Startup helpers for the main form, run before it is usable. Native imports feed two jobs:
' reading display metrics to derive a page zoom, and showing a window topmost without taking
' focus. Registry checks cover a scripting zone setting, the Windows and browser versions, and an
' install-in-progress flag; each failing check shows a message and ends the whole process with
' End. Other steps write one browser registry value, pick the tray icon, and open four SQLite
' connections, creating missing database files. The results land in class state declared
' elsewhere: the zoom field, the tray icon and the dbApp, dbBrowser, dbHelper and dbService
' connections.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    <DllImport("wininet.dll", CharSet:=CharSet.Auto)>
    Private Shared Function InternetGetConnectedState(ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean

    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function AttachConsole(ByVal dwProcessId As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FreeConsole() As Boolean
    End Function

    ''' <summary>
    ''' Passing the DeviceCap enum as nIndex lets GetScalingFactors ask for VERTRES, DESKTOPVERTRES
    ''' and LOGPIXELSY by name.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Shared Function GetDeviceCaps(hdc As IntPtr, nIndex As DeviceCap) As Integer
    End Function

    ''' <summary>
    ''' These three constants are used only by ShowInactiveTopmost, as the ShowWindow command and
    ''' the SetWindowPos insert-after and flags values.
    ''' </summary>
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const HWND_TOPMOST As Integer = -1
    Private Const SWP_NOACTIVATE As UInteger = &H10
    Dim showStatusAfterDelayTask As Task = Nothing

    <DllImport("user32.dll")> Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")> Private Shared Function SetWindowPos(hWnd As Integer, hWndInsertAfter As Integer, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' ShowWindow first makes the form visible without activating it. SetWindowPos then raises it
    ''' to the topmost band at its current bounds. SWP_NOACTIVATE keeps keyboard focus in whatever
    ''' window had it.
    ''' </summary>
    Public Shared Sub ShowInactiveTopmost(ByVal frm As Form)
        ShowWindow(frm.Handle, SW_SHOWNOACTIVATE)
        SetWindowPos(frm.Handle.ToInt32(), HWND_TOPMOST, frm.Left, frm.Top, frm.Width, frm.Height, SWP_NOACTIVATE)
    End Sub

    ''' <summary>
    ''' Prefers the ratio of physical to reported screen height, and falls back to logical DPI over
    ''' 96 only when that ratio is exactly 1. Example: DESKTOPVERTRES 2160 over VERTRES 1440 returns
    ''' 1.5. With 1080 over 1080 and LOGPIXELSY 120, it returns 120/96 = 1.25.
    ''' </summary>
    Private Function GetScalingFactors() As Single
        Using screenGraphics As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            Dim hdc As IntPtr = screenGraphics.GetHdc()
            Try
                Dim nativeHeight As Integer = GetDeviceCaps(hdc, DeviceCap.VERTRES)
                Dim scaledHeight As Integer = GetDeviceCaps(hdc, DeviceCap.DESKTOPVERTRES)
                Dim logicalDpiY As Integer = GetDeviceCaps(hdc, DeviceCap.LOGPIXELSY)
                Dim zoomFactor As Single = CSng(scaledHeight) / CSng(nativeHeight)
                Dim dpiScalingFactor As Single = CSng(logicalDpiY) / 96.0!
                Return If(zoomFactor <> 1.0!, zoomFactor, dpiScalingFactor)
            Finally
                ' GetHdc locks the Graphics object, so the DC is released in Finally, before Using
                ' disposes it, even when a GetDeviceCaps call throws.
                screenGraphics.ReleaseHdc(hdc)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Maps the scaling factor to a percentage that rises faster than the factor itself. Factor 1
    ''' gives 100. Factor 1.25 gives 1.25^1.89 × 100 ≈ 152. Factor 1.5 gives about 215. The result
    ''' is clamped to 10..1000, and any exception leaves zoom at 100.
    ''' </summary>
    Private Sub SetZoomDependingOnDPI()
        Try
            Dim dpiZoomFactor As Double = GetScalingFactors()

            zoom = 100 * Math.Pow(dpiZoomFactor, 1.89)
            zoom = Math.Max(10, Math.Min(zoom, 1000))
        Catch
            zoom = 100
        End Try
    End Sub

    ''' <summary>
    ''' Checks the HKCU value first and then the HKLM value. A nonzero value in either starts the
    ''' same prompt. Declining the prompt, or a value still nonzero after the user's changes, ends
    ''' the process.
    ''' </summary>
    Private Sub CheckJSEnabled()
        Dim runLMFallback As Boolean = False
        Try
            ' A missing value converts to 0 through CInt(Nothing), so it counts as passing. Any
            ' exception while reading also falls through to the HKLM check.
            If CInt(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3", False).GetValue("1400")) <> 0 Then
                If MsgBox("ZenriDex Blocker requires Javascript to be enabled in ""Internet Properties"" to display properly. Would you like to do this now?", MsgBoxStyle.YesNo, "ZenriDex Blocker - Javascript Required") = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("inetcpl.cpl")
                    MsgBox("In the ""Internet Properties"" window, please do the following:" & vbNewLine & vbNewLine &
                          "1) Click the Security tab." & vbNewLine &
                          "2) Ensure ""Internet"" is highlighted at the top." & vbNewLine &
                          "3) Click the ""Custom Level..."" button." & vbNewLine &
                          "4) In the pop-up, scroll to the ""Scripting"" section (near the bottom)." & vbNewLine &
                          "5) Click ""Enable"" under ""Active scripting"" then click ""OK.""" & vbNewLine &
                          "6) Click ""Yes"" to accept the warning, then click ""OK"" again to close the ""Internet Properties"" window." & vbNewLine &
                          "7) Click ""OK"" below once this is done.",
                           vbOKOnly, "ZenriDex Blocker - How To Enable Javascript")
                    ' The value is read again only after the user closes the instruction box. The
                    ' result therefore depends on the user having applied the change in the
                    ' control panel window before clicking OK.
                    If CInt(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3", False).GetValue("1400")) <> 0 Then
                        MsgBox("Javascript is still not enabled. Please re-launch the program to try again.", vbOKOnly, "ZenriDex Blocker - Javascript Required")
                        End
                    Else
                        MsgBox("Thanks for enabling Javascript!", MsgBoxStyle.OkOnly, "ZenriDex Blocker - Thank You")
                    End If
                Else
                    End
                End If
            Else
                ' A zero in HKCU does not finish the check. HKLM is still consulted, so both hives
                ' must read zero for startup to pass without a prompt.
                runLMFallback = True
            End If
        Catch ex As Exception
            runLMFallback = True
        End Try

        If runLMFallback = True Then
            Try
                ' A zero here returns silently. Exceptions in this branch are swallowed, so a
                ' failing HKLM lookup lets startup continue.
                If CInt(GetLMRegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3").GetValue("1400")) <> 0 Then
                    If MsgBox("ZenriDex Blocker requires Javascript to be enabled in ""Internet Properties"" to display properly. Would you like to do this now?", MsgBoxStyle.YesNo, "ZenriDex Blocker - Javascript Required") = MsgBoxResult.Yes Then
                        System.Diagnostics.Process.Start("inetcpl.cpl")
                        MsgBox("In the ""Internet Properties"" window, please do the following:" & vbNewLine & vbNewLine &
                              "1) Click the Security tab." & vbNewLine &
                              "2) Ensure ""Internet"" is highlighted at the top." & vbNewLine &
                              "3) Click the ""Custom Level..."" button." & vbNewLine &
                              "4) In the pop-up, scroll to the ""Scripting"" section (near the bottom)." & vbNewLine &
                              "5) Click ""Enable"" under ""Active scripting"" then click ""OK.""" & vbNewLine &
                              "6) Click ""Yes"" to accept the warning, then click ""OK"" again to close the ""Internet Properties"" window." & vbNewLine &
                              "7) Click ""OK"" below once this is done.",
                              vbOKOnly, "ZenriDex Blocker - How To Enable Javascript")
                        If CInt(GetLMRegistryKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\Zones\3").GetValue("1400")) <> 0 Then
                            MsgBox("Javascript is still not enabled. Please re-launch the program to try again.", vbOKOnly, "ZenriDex Blocker - Javascript Required")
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

    Private Sub CheckVersions()
        ' The versions read are Windows' and Internet Explorer's, so the check applies on Windows only.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        Try
            ' AndAlso binds tighter than OrElse. The test therefore reads as (major 6, minor not
            ' 0, and web.Version.Major below 11) or (major above 6 and web.Version.Major below
            ' 11). Example: 6.1 with version 10 prompts and then ends the process whether or not
            ' the user chooses to download.
            If Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor <> 0 AndAlso web.Version.Major < 11 OrElse Environment.OSVersion.Version.Major > 6 AndAlso web.Version.Major < 11 Then
                If MsgBox("ZenriDex Blocker requires Internet Explorer 11 or later to run. Would you like to download the latest version now?", MsgBoxStyle.YesNo, "ZenriDex Blocker - IE 11 Required") = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("https://vendor.example/support/Version-IE/")
                End If
                End
            ElseIf Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor = 0 OrElse Environment.OSVersion.Version.Major < 6 Then
                MsgBox("ZenriDex Blocker requires Windows 7 or later to run. Please update Windows and try again.", vbOKOnly, "ZenriDex Blocker - Windows Version Unsupported")
                End
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact string "true" blocks launch. A missing value or any other text passes. Any
    ''' exception from the lookup is treated as missing registry keys, which shows guidance and ends
    ''' the process.
    ''' </summary>
    Private Sub EnsureNotWaitingOnFirstLaunch()
        Try
            If GetLMRegistryKey("Software\ZenriDex\Blocker\Settings").GetValue("JustInstalled") IsNot Nothing Then
                If CStr(GetLMRegistryKey("Software\ZenriDex\Blocker\Settings").GetValue("JustInstalled")) = "true" Then
                    MsgBox("The installation hasn't completely finished yet. Please wait for the app to launch automatically or wait a minute before launching the app again.", vbOKOnly, "ZenriDex Blocker - Busy Installing...")
                    End
                End If
            End If
        Catch ex As Exception
            MsgBox("ZenriDex Blocker detected missing registry keys needed for the app to open. This can happen if you just installed the app, recently made changes to your antivirus software, or used registry cleaning software." & vbNewLine & vbNewLine & "To fix this, please restart your computer. If you still have issues, please temporarily disable your antivirus or other security software and run the ZenriDex Blocker installer again. If you prefer to keep your antivirus enabled, you can add exceptions for files in:" & vbNewLine & vbNewLine & AppDomain.CurrentDomain.BaseDirectory & vbNewLine & vbNewLine & "Also add exceptions to allow registry key changes to:" & vbNewLine & vbNewLine & "(HKLM)\Software\ZenriDex" & vbNewLine & "(HKLM/HKCU)\Software\Google\Chrome" & vbNewLine & "(HKLM/HKCU)\Software\Microsoft\Edge" & vbNewLine & "(HKLM/HKCU)\Software\Mozilla" & vbNewLine & "(HKLM/HKCU)\Software\WOW6432Node\Google\Chrome" & vbNewLine & "(HKLM/HKCU)\Software\WOW6432Node\Microsoft\Edge" & vbNewLine & "(HKLM/HKCU)\Software\WOW6432Node\Mozilla", vbOKOnly, "ZenriDex Blocker - Missing Registry Keys")
            End
        End Try
    End Sub

    ''' <summary>
    ''' The Integer -1 is written as a DWORD, so the stored bit pattern is 0xFFFFFFFF. Failures to
    ''' open or write the key are ignored, and startup goes on.
    ''' </summary>
    Private Sub AddMaxScriptStatementsKey()
        Try
            Dim theValue As Integer = -1

            Using stylesKey As RegistryKey = GetCURegistryKey("Software\Microsoft\Internet Explorer\Styles", True)
                stylesKey.SetValue("MaxScriptStatements", theValue, RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The icon shade is the opposite of the taskbar theme, so it stays visible: a "dark" theme
    ''' gets the light icon and every other result gets the dark one.
    ''' </summary>
    Private Sub SetTaskbarIcon()
        If GetTaskBarThemeFromOS() = "dark" Then
            tray.Icon = My.Resources.taskbar_icon_light
        Else
            tray.Icon = My.Resources.taskbar_icon_dark
        End If
    End Sub

    ''' <summary>
    ''' Each connection gets one retry. If the first Open fails, an empty file is created when
    ''' absent, then Open is tried again. A second failure reaches the outer handler. The order
    ''' matters, because a failure on an earlier database stops the later ones from being opened at
    ''' all.
    ''' </summary>
    Sub OpenDatabases()
        Try
            Try
                ' A SqliteException from dbApp (a locked or corrupt file) is not helped by
                ' creating the file or retrying, so it goes straight to the outer handler.
                dbApp.Open()
            Catch ex As SqliteException
                Throw
            Catch ex As Exception
                ' File.Create throws if the folder under CommonApplicationData does not exist,
                ' which also ends in the outer handler. Dispose closes the new file's handle
                ' before SQLite opens it.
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
            ' Every unrecovered open failure, including a rethrown SqliteException, is logged,
            ' reported as a locked database, and ends the process.
            WriteError(ex)
            MsgBox("The databases where your settings are stored are locked and can't be opened. Try opening ZenriDex Blocker in a few seconds.", MsgBoxStyle.Exclamation, "Error Reading Database")
            End
        End Try
    End Sub

End Class
