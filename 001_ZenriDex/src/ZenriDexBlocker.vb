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
        If e.CloseReason = CloseReason.UserClosing AndAlso settings.jc.CloseToTray = "true" Then
            e.Cancel = True
            ignoreFirstStatusMouseMove = True
            ' Remembers whether the window was maximized so it can be reopened in that state.
            If Me.WindowState = FormWindowState.Maximized Then
                Me.WindowState = FormWindowState.Normal
                shouldReopenAppMaximized = True
            Else
                shouldReopenAppMaximized = False
            End If
            Me.Hide()
            ShowInTaskbar = False
        Else
            DisposeOpenObjects()
        End If

    End Sub
    Private Sub ShowInfo()
        ' "0.0#" with invariant culture always gives a dot and one or two decimals: 2 shows "2.0",
        ' 2.15 shows "2.15".
        MsgBox("ZenriDex Blocker" + vbNewLine + "Version " + currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) + vbNewLine + "https://www.focusvendor.example" & vbNewLine & vbNewLine & "ZenriDex Blocker temporarily blocks websites and applications to help you get work done." & vbNewLine & vbNewLine & "Copyright (c) 2026. ZenriDex Software Inc.", MsgBoxStyle.OkOnly, "About ZenriDex Blocker")
    End Sub

End Class
